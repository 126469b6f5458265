' Stand-in for SA2001 (the modelling program, a whole host program; not the real library): its
' application object, through which SAWrapper opens encyclopedias and reaches everything else.
Namespace SA2001

    Public Class Lexus
        Private Const InternalDataWorkspaceEnabled As Integer = 7781

        Private ency As Encyclopedia
        Private ReadOnly servers As New List(Of String)
        Private authUser As String = ""
        Friend AuditId As String = ""

        ' The program shows itself as soon as it has started.
        Public ReadOnly Property Lexus_Visible As Boolean = True

        ' The install folder, where this library lies, with a trailing separator.
        Public Function Lexus_GetExePath() As String
            Return Path.GetDirectoryName(GetType(Lexus).Assembly.Location) & Path.DirectorySeparatorChar
        End Function

        ' "isaimf": a new ISAImf on the open encyclopedia; Nothing for other names or before an encyclopedia is open.
        Public Function Lexus_Interface(ByVal name As String) As Object
            If ency Is Nothing OrElse Not String.Equals(name, "isaimf", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If
            Return Wrap(New Imf(ency))
        End Function

        Public ReadOnly Property Lexus_Encyclopedia As Encyclopedia
            Get
                Return ency
            End Get
        End Property

        ' From a UDL file whose Unicode text holds the OLE DB init string on its last line.
        Public Sub Lexus_OpenEncyclopedia(ByVal udlFile As String)
            If Not File.Exists(LocalPath(udlFile)) Then
                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No UDL file " & udlFile)
            End If
            Open(File.ReadAllLines(LocalPath(udlFile), Text.Encoding.Unicode).LastOrDefault(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("[") AndAlso Not l.StartsWith(";")), 0, False)
        End Sub

        Public Sub Lexus_OpenEncyclopediaString(ByVal connection As String)
            Open(connection, 0, False)
        End Sub

        Public Sub Lexus_OpenEncyclopediaUsingConnectionStringAndWorkspace(ByVal connection As String, ByVal workspaceId As Integer)
            Open(connection, workspaceId, True)
        End Sub

        ' Selects the encyclopedia that the connection's Initial Catalog names.
        Private Sub Open(ByVal connection As String, ByVal workspaceId As Integer, ByVal inWorkspace As Boolean)
            Dim parts As Dictionary(Of String, String) = ParseConnection(connection), name As String = Nothing
            If Not parts.TryGetValue("Initial Catalog", name) OrElse name = "" Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "No Initial Catalog in the connection")
            End If
            ency = New Encyclopedia(Me, Store.Open(name), workspaceId, inWorkspace)
            RememberServer(parts)
        End Sub

        Private Shared Function ParseConnection(ByVal connection As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part As String In If(connection, "").Split(";"c)
                Dim pair As String() = part.Split({"="c}, 2)
                If pair.Length = 2 Then
                    result(pair(0).Trim()) = pair(1).Trim()
                End If
            Next
            Return result
        End Function

        Private Sub RememberServer(ByVal parts As Dictionary(Of String, String))
            Dim server As String = Nothing
            If parts.TryGetValue("Data Source", server) AndAlso Not servers.Contains(server, StringComparer.OrdinalIgnoreCase) Then
                servers.Add(server)
            End If
        End Sub

        Public Sub Lexus_SetAuthUser(ByVal user As String)
            authUser = user
        End Sub

        ' Stamps the items created from now on.
        Public Sub Lexus_SetAuditId(ByVal auditId As String)
            Me.AuditId = auditId
        End Sub

        ' Opens an edit session on an item: fails when another session holds it.
        Public Function Lexus_GetSAEditSession(ByVal ddId As Integer, ByVal readOnlySession As Boolean, ByRef parameters As String, ByVal size As Integer, ByRef handle As Integer) As Integer
            Dim store As Store = ency.Store
            store.Item(ddId)
            SyncLock store.Sessions
                If store.Sessions.ContainsKey(ddId) Then
                    Fail(IMFERRORCODE.IMFERR_OBJECTISLOCKED, "Item " & ddId & " is held by another edit session")
                End If
                handle = store.NextNumber()
                store.Sessions(ddId) = handle
            End SyncLock
            Return IMFERRORCODE.IMFERR_NOERROR
        End Function

        Public Function Lexus_ReleaseSAEditSession(ByVal ddId As Integer, ByVal handle As Integer, ByRef parameters As String, ByVal size As Integer) As Integer
            Dim held As Integer
            If Not ency.Store.Sessions.TryGetValue(ddId, held) OrElse held <> handle Then
                Return IMFERRORCODE.IMFERR_OBJECTISLOCKED
            End If
            ency.Store.Sessions.Remove(ddId)
            Return IMFERRORCODE.IMFERR_NOERROR
        End Function

        ' Item 7781: whether the encyclopedia was opened in a workspace. No other item is known.
        Public Function Lexus_GetInternalData(ByVal item As Integer, ByRef value As Object) As Integer
            If item <> InternalDataWorkspaceEnabled Then
                Return IMFERRORCODE.IMFERR_NOTFOUND
            End If
            value = ency IsNot Nothing AndAlso ency.WorkspaceEnabled
            Return IMFERRORCODE.IMFERR_NOERROR
        End Function

        ' Opens the connection, without its OLE DB provider, through SqlClient.
        Public Function Lexus_VerifyServerConnection(ByVal connection As String) As Boolean
            Dim parts As Dictionary(Of String, String) = ParseConnection(connection)
            parts.Remove("Provider")
            Try
                Using sql As New System.Data.SqlClient.SqlConnection(String.Join(";", parts.Select(Function(p) p.Key & "=" & p.Value)))
                    sql.Open()
                End Using
            Catch exc As Exception
                Return False
            End Try
            RememberServer(parts)
            Return True
        End Function

        ' The servers of the connections opened or verified, separated by ";".
        Public Function Lexus_GetSQLServerList() As String
            Return String.Join(";", servers)
        End Function

        ' Checks the data XML (SAProperty elements) against the class and type; with create non-zero also creates the
        ' diagram or definition with those values and gives its ddid. xmlOutput: the normalised XML, faults marked.
        Public Function Lexus_ValidateXMLAttribBufferAndMaybeCreateObject(ByVal saClass As Integer, ByVal saType As Integer, ByVal name As String, ByVal xml As String, ByRef xmlOutput As String, ByVal size As Integer, ByVal create As Integer, ByRef ddId As Integer) As Integer
            Try
                Dim values As List(Of String()) = ency.Validate(ency.GetMetaItem(saClass, saType), 0, name, xml, xmlOutput)
                If create <> 0 Then
                    If saClass = 2 Then
                        Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "A symbol is created on its diagram")
                    End If
                    Dim item As Rec = ency.Create(saClass, saType, name)
                    ency.Apply(item, values)
                    ddId = item.Id
                End If
                Return IMFERRORCODE.IMFERR_NOERROR
            Catch exc As COMException
                Return exc.ErrorCode
            End Try
        End Function

        ' Checks the data XML against the item; with save non-zero also stores the values, which takes the item's
        ' own edit session handle.
        Public Function Lexus_ValidateXMLAttribBufferAndMaybeSaveObject(ByVal ddId As Integer, ByVal saClass As Integer, ByVal saType As Integer, ByVal name As String, ByVal editHandle As Integer, ByVal xml As String, ByRef xmlOutput As String, ByVal size As Integer, ByVal save As Integer) As Integer
            Try
                Dim item As Rec = ency.Store.Item(ddId, saClass)
                If item.Type <> saType Then
                    Fail(IMFERRORCODE.IMFERR_NOTFOUND, "Item " & ddId & " is not of type " & saType)
                End If
                Dim values As List(Of String()) = ency.Validate(item.Meta, ddId, name, xml, xmlOutput)
                If save <> 0 Then
                    Dim held As Integer
                    If Not ency.Store.Sessions.TryGetValue(ddId, held) OrElse held <> editHandle Then
                        Fail(IMFERRORCODE.IMFERR_OBJECTISLOCKED, "Edit session " & editHandle & " does not hold item " & ddId)
                    End If
                    ency.CheckWrite(item, True)
                    ency.Apply(item, values)
                End If
                Return IMFERRORCODE.IMFERR_NOERROR
            Catch exc As COMException
                Return exc.ErrorCode
            End Try
        End Function

        ' The choices of a property as <MetaList ListName><MetaListItem Name DiagramImage MenuImage/>…</MetaList>, only those
        ' named in restrictList (split by ";", "," or lines) when it names any. The item ddId gives the type when it exists.
        Public Function Lexus_GetChoicesListAsXML(ByVal ddId As Integer, ByVal saClass As Integer, ByVal saType As Integer, ByVal xml As String, ByVal name As String, ByVal propertyName As String, ByVal restrictList As String, ByRef xmlOutput As String, ByVal size As Integer) As Integer
            Try
                Dim item As Rec = ency.Store.Find(ddId)
                Dim found As MetaProperty = If(item Is Nothing, ency.GetMetaItem(saClass, saType), item.Meta).Prop(propertyName)
                If found Is Nothing OrElse found.List Is Nothing Then
                    Fail(IMFERRORCODE.IMFERR_NOTFOUND, "Property " & propertyName & " has no choice list")
                End If
                xmlOutput = found.List.ToXml(If(restrictList, "").Split({";"c, ","c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) v.Trim())).ToString(SaveOptions.DisableFormatting)
                Return IMFERRORCODE.IMFERR_NOERROR
            Catch exc As COMException
                Return exc.ErrorCode
            End Try
        End Function

        ' Licences: the stand-in holds none, so every call refuses (0).
        Public Function Lexus_VISIOCheckOutLicense() As Integer
            Return 0
        End Function

        Public Function Lexus_VISIOCheckInLicense() As Integer
            Return 0
        End Function

        Public Function Lexus_SAXTCheckOutLicense(ByVal updater As Boolean) As Integer
            Return 0
        End Function

        Public Function Lexus_SAXTCheckInLicense(ByVal updater As Boolean) As Integer
            Return 0
        End Function

        Public Function Lexus_SAXTWSCheckOutLicense() As Integer
            Return 0
        End Function

        Public Function Lexus_SAXTWSCheckInLicense() As Integer
            Return 0
        End Function
    End Class

End Namespace
