' Stand-in for SA2001, the modelling program's automation library (a whole host program, not rebuilt):
' the COM interfaces through which its objects reach SAWrapper, and its error codes. Not the real library.
Namespace SA2001

    Public Enum IMFERRORCODE
        IMFERR_NOERROR = 0
        IMFERR_DEFNOACCESS = &H80041101     ' the class and type may not be edited or created
        IMFERR_NOTFOUND = &H80041102        ' no such item, type, property, file, relation or workspace
        IMFERR_INVALIDDATA = &H80041103     ' a value, XML or report text that cannot be taken
        IMFERR_EXISTS = &H80041104          ' an item of that name and type, or that relation, is there already
        IMFERR_CHECKEDOUT = &H80041105      ' checked out (frozen), or not checked out when checking in
        IMFERR_OBJECTISLOCKED = &H8004200D  ' another edit session holds the item, or the handle is not its own
    End Enum

    <ComImport, Guid("5A2001D1-6E0C-4B1D-9A51-0000000000D1"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface Definition
        ReadOnly Property ddId As Integer
        ReadOnly Property SAClass As Integer
        ReadOnly Property SAType As Integer
        ReadOnly Property [ReadOnly] As Boolean
        ReadOnly Property MetaItem As MetaItem
        Function GetDataAsXML() As String
        Sub SetDataAsXML(ByVal data As String)
        Sub SetProperty(ByVal name As String, ByVal value As String)
        Sub Save()
        Sub Delete()
        Function GetXML(ByRef xml As String) As Boolean
    End Interface

    <ComImport, Guid("5A2001D1-6E0C-4B1D-9A51-0000000000D2"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface Diagram
        ReadOnly Property ddId As Integer
        ReadOnly Property name As String
        ReadOnly Property SAClass As Integer
        ReadOnly Property SAType As Integer
        ReadOnly Property AuditID As String
        ReadOnly Property MetaItem As MetaItem
        Function GetDataAsXML() As String
        Sub SetDataAsXML(ByVal data As String)
        Sub Save()
        Sub Delete()
        Function GetXML(ByRef xml As String) As Boolean
        Function SetXML(ByVal clientXML As String, ByVal previousXML As String) As String
        Function CreateSymbol(ByVal name As String, ByVal saType As Integer) As Symbol
        Function GetSymbolById(ByVal ddId As Integer) As Symbol
    End Interface

    <ComImport, Guid("5A2001D1-6E0C-4B1D-9A51-0000000000D3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface Symbol
        ReadOnly Property ddId As Integer
        ReadOnly Property Handle As Integer
        ReadOnly Property name As String
        ReadOnly Property SAType As Integer
        ReadOnly Property MetaItem As MetaItem
        Function GetDataAsXML() As String
        Sub SetDataAsXML(ByVal data As String)
        Sub SetProperty(ByVal name As String, ByVal value As String)
        Sub Save()
    End Interface

    ' Lower-level calls of the program. Each answers an IMFERRORCODE value, 0 when done.
    <ComImport, Guid("5A2001D1-6E0C-4B1D-9A51-0000000000D4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface ISAImf
        Function SAAddRelation(ByVal relation As Integer, ByVal fromId As Integer, ByVal toId As Integer) As Integer
        Function SADeleteRelation(ByVal relation As Integer, ByVal fromId As Integer, ByVal toId As Integer) As Integer
        Function SAFileImport(ByVal externalFile As String, ByVal internalName As String) As Integer
        Function SAFileExport(ByVal internalName As String, ByVal externalFile As String) As Integer
        Function SAFileDelete(ByVal internalName As String) As Integer
        Function SAFreezeOrCheckOut(ByVal ddId As Integer, ByVal checkIn As Integer) As Integer
        Function SAOpenDiagramDGX(ByVal ddId As Integer, ByRef openAs As Integer) As Integer
        Function SAGetDiagramAttributeDGX(ByVal openAs As Integer, ByVal attribute As String, ByRef value As String, ByVal size As Integer) As Integer
        Function SACloseDiagramDGX(ByVal openAs As Integer) As Integer
        Function SADiagramToSVG(ByVal openAs As Integer, ByVal fileName As String) As Integer
        Function SAGetMetaItemInformation(ByVal diagramType As Integer, ByVal symbolType As Integer, ByRef copyOnDrop As Integer, ByRef hasDefinition As Integer, ByRef width As Integer, ByRef height As Integer, ByRef fontFlags As Integer, ByRef fontHeight As Integer, ByRef penStyle As Integer, ByRef textDrawFlags As Integer, ByRef flags As Integer, ByRef penColour As Integer, ByRef fillColour As Integer, ByRef fontColour As Integer) As Integer
        Function SAGetImageFileNames(ByVal saClass As Integer, ByVal saType As Integer, ByRef diagramImage As String, ByVal diagramSize As Integer, ByRef menuImage As String, ByVal menuSize As Integer) As Integer
        Function SACanBeEdited(ByVal saClass As Integer, ByVal saType As Integer) As Integer
        Function SACanBeNewed(ByVal saClass As Integer, ByVal saType As Integer) As Integer
    End Interface

    <ComImport, Guid("5A2001D1-6E0C-4B1D-9A51-0000000000D5"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface SAObjects
        ReadOnly Property Count As Integer
        Function GetEnumerator() As IEnumerator
    End Interface

    ' The class every COM object handed out is typed as.
    <ComImport, Guid("5A2001D1-6E0C-4B1D-9A51-0000000000C1")>
    Friend Class ComObject
    End Class

    Friend Module Interop
        ' A real COM object (an RCW) over a managed object, so that callers can release it.
        Friend Function Wrap(ByVal impl As Object) As Object
            Dim unknown As IntPtr = Marshal.GetIUnknownForObject(impl)
            Try
                Return Marshal.GetTypedObjectForIUnknown(unknown, GetType(ComObject))
            Finally
                Marshal.Release(unknown)
            End Try
        End Function

        Friend Sub Fail(ByVal code As IMFERRORCODE, ByVal message As String)
            Throw New COMException(message, code)
        End Sub

        ' Runs a call and gives its error code, 0 when it went through.
        Friend Function Code(ByVal action As Action) As Integer
            Try
                action()
                Return 0
            Catch exc As COMException
                Return exc.ErrorCode
            End Try
        End Function

        ' Paths may come with either separator.
        Friend Function LocalPath(ByVal fileName As String) As String
            Return fileName.Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Module

End Namespace
