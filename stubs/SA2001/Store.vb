' Stand-in for SA2001 (the modelling program; not the real library): its encyclopedias, one store per
' name (the Initial Catalog) for the whole process, so every Lexus opened on that name sees the same data.
Namespace SA2001

    ' One item of an encyclopedia: a diagram (class 1), symbol (2) or definition (3).
    Friend Class Rec
        Public Id As Integer
        Public Cls As Integer
        Public Type As Integer
        Public Name As String
        Public AuditID As String
        Public Diagram As Integer       ' a symbol's diagram
        Public DefId As Integer         ' a symbol's definition, 0 when none
        Public ReadOnly Props As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Meta As MetaItem
            Get
                Return MetaItem.Find(Cls, Type)
            End Get
        End Property
    End Class

    Friend Class Store
        Public Const RelationContains As Integer = 3       ' diagram to symbol
        Public Const RelationExpandsTo As Integer = 5      ' symbol to diagram
        Public Shared ReadOnly RelationNumbers As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {{"contains", RelationContains}, {"expands to", RelationExpandsTo}}
        Public Shared ReadOnly ClassNumbers As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {{"Diagram", 1}, {"Symbol", 2}, {"Definition", 3}}

        Private Shared ReadOnly Stores As New Dictionary(Of String, Store)(StringComparer.OrdinalIgnoreCase)
        Private Shared blankImage As Byte()

        Public ReadOnly Objects As New SortedDictionary(Of Integer, Rec)
        Public ReadOnly Relations As New List(Of Integer())                ' {number, from, to}
        Public ReadOnly Files As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Sessions As New Dictionary(Of Integer, Integer)   ' ddid to edit session handle
        Public ReadOnly CheckedOut As New HashSet(Of Integer)
        Public ReadOnly Workspaces As New Dictionary(Of Integer, String) From {{1, "Enterprise Architects Workspace"}, {2, "Team Workspace"}}
        Private lastNumber As Integer

        ' The store of that name, made on first use with the metamodel's images in its files table.
        Public Shared Function Open(ByVal name As String) As Store
            SyncLock Stores
                Dim found As Store = Nothing
                If Not Stores.TryGetValue(name, found) Then
                    found = New Store()
                    For Each image As String In MetaItem.ImageNames
                        found.Files(image) = BlankJpeg()
                    Next
                    Stores(name) = found
                End If
                Return found
            End SyncLock
        End Function

        ' A blank placeholder image.
        Private Shared Function BlankJpeg() As Byte()
            If blankImage Is Nothing Then
                Using image As New System.Drawing.Bitmap(16, 16), graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(image), stream As New MemoryStream()
                    graphics.Clear(System.Drawing.Color.White)
                    image.Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg)
                    blankImage = stream.ToArray()
                End Using
            End If
            Return blankImage
        End Function

        ' A new number for an item or handle.
        Public Function NextNumber() As Integer
            SyncLock Me
                lastNumber += 1
                Return lastNumber
            End SyncLock
        End Function

        Public Function Add(ByVal saClass As Integer, ByVal saType As Integer, ByVal name As String, ByVal auditId As String) As Rec
            Dim item As New Rec With {.Id = NextNumber(), .Cls = saClass, .Type = saType, .Name = name, .AuditID = auditId}
            SyncLock Me
                Objects(item.Id) = item
            End SyncLock
            Return item
        End Function

        Public Function Find(ByVal ddId As Integer) As Rec
            Dim item As Rec = Nothing
            Objects.TryGetValue(ddId, item)
            Return item
        End Function

        ' The item, of that class unless saClass is 0; fails when there is none.
        Public Function Item(ByVal ddId As Integer, Optional ByVal saClass As Integer = 0) As Rec
            Dim found As Rec = Find(ddId)
            If found Is Nothing OrElse (saClass <> 0 AndAlso found.Cls <> saClass) Then
                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No item " & ddId & If(saClass = 0, "", " of class " & saClass))
            End If
            Return found
        End Function

        Public Function Named(ByVal saClass As Integer, ByVal saType As Integer, ByVal name As String) As Rec
            Return Objects.Values.FirstOrDefault(Function(r) r.Cls = saClass AndAlso r.Type = saType AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function SymbolsOf(ByVal diagram As Rec) As List(Of Rec)
            Return Objects.Values.Where(Function(r) r.Cls = 2 AndAlso r.Diagram = diagram.Id).ToList()
        End Function

        ' Removes an item, a diagram with its symbols, and their relations, sessions and check-outs.
        Public Sub Remove(ByVal item As Rec)
            SyncLock Me
                For Each gone As Rec In If(item.Cls = 1, SymbolsOf(item), New List(Of Rec)).Concat({item})
                    Objects.Remove(gone.Id)
                    Sessions.Remove(gone.Id)
                    CheckedOut.Remove(gone.Id)
                    Relations.RemoveAll(Function(r) r(1) = gone.Id OrElse r(2) = gone.Id)
                Next
            End SyncLock
        End Sub

        ' The item that holds a property's value: a symbol's definition when that has the property too.
        Public Function Holder(ByVal item As Rec, ByVal name As String) As Rec
            Dim definition As Rec = Find(item.DefId)
            If item.Cls = 2 AndAlso definition IsNot Nothing AndAlso definition.Meta.Prop(name) IsNot Nothing Then
                Return definition
            End If
            Return item
        End Function

        Public Function Value(ByVal item As Rec, ByVal name As String) As String
            Dim found As String = Nothing
            Holder(item, name).Props.TryGetValue(name, found)
            Return If(found, "")
        End Function
    End Class

End Namespace
