' Stand-in for SA2001 (the modelling program; not the real library): an open encyclopedia, its items,
' the checks on their values, and its TABULAR reports.
Imports <xmlns:xlink="http://www.w3.org/1999/xlink">

Namespace SA2001

    Public Class Encyclopedia
        Friend ReadOnly Store As Store
        Friend ReadOnly WorkspaceEnabled As Boolean
        Private ReadOnly program As Lexus
        Private workspace As Integer = 1

        Friend Sub New(ByVal program As Lexus, ByVal store As Store, ByVal workspaceId As Integer, ByVal inWorkspace As Boolean)
            Me.program = program
            Me.Store = store
            WorkspaceEnabled = inWorkspace
            If WorkspaceEnabled AndAlso SetWorkspaceID(workspaceId) <> 0 Then
                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No workspace " & workspaceId)
            End If
        End Sub

        Public Function CreateDefinition(ByVal name As String, ByVal saType As Integer) As Definition
            Return Wrap(New SAItem(Me, Create(3, saType, name)))
        End Function

        Public Function CreateDiagramQuiet(ByVal name As String, ByVal saType As Integer) As Diagram
            Return Wrap(New SAItem(Me, Create(1, saType, name)))
        End Function

        Public Function GetDefinitionById(ByVal ddId As Integer) As Definition
            Return Wrap(New SAItem(Me, Store.Item(ddId, 3)))
        End Function

        Public Function GetDiagramById(ByVal ddId As Integer) As Diagram
            Return Wrap(New SAItem(Me, Store.Item(ddId, 1)))
        End Function

        ' The items of a class whose names match nameFilter ("*" matches any text), of type saType unless it is 0.
        Public Function GetFilteredObjects(ByVal saClass As Integer, ByVal nameFilter As String, ByVal saType As Integer) As SAObjects
            Dim pattern As New Regex("^" & Regex.Escape(If(nameFilter, "")).Replace("\*", ".*") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim found As List(Of Object) = Store.Objects.Values.Where(Function(r) r.Cls = saClass AndAlso (saType = 0 OrElse r.Type = saType) AndAlso pattern.IsMatch(r.Name)) _
                .Select(Function(r) Wrap(New SAItem(Me, r))).ToList()
            Return Wrap(New ObjectList(found))
        End Function

        ' Class 1: every diagram type; class 2: the symbol types allowed on diagram type diagramType; class 3: every definition type.
        Public Function GetMetaItems(ByVal saClass As Integer, ByVal diagramType As Integer) As MetaItem()
            If saClass = 2 Then
                Return GetMetaItem(1, diagramType).Symbols.Select(Function(t) MetaItem.Find(2, t)).ToArray()
            End If
            Return MetaItem.All.Where(Function(m) m.SAClass = saClass).ToArray()
        End Function

        Public Function GetMetaItem(ByVal saClass As Integer, ByVal saType As Integer) As MetaItem
            Dim found As MetaItem = MetaItem.Find(saClass, saType)
            If found Is Nothing Then
                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No type " & saType & " of class " & saClass)
            End If
            Return found
        End Function

        Friend Function Create(ByVal saClass As Integer, ByVal saType As Integer, ByVal name As String) As Rec
            If Not GetMetaItem(saClass, saType).CanNew Then
                Fail(IMFERRORCODE.IMFERR_DEFNOACCESS, "Items of type " & saType & " may not be created")
            End If
            CheckName(saClass, saType, name)
            Return Store.Add(saClass, saType, name, program.AuditId)
        End Function

        ' A name must be given, and be the only one of its type among diagrams and definitions.
        Private Sub CheckName(ByVal saClass As Integer, ByVal saType As Integer, ByVal name As String)
            If String.IsNullOrEmpty(name) Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "An item needs a name")
            End If
            If saClass <> 2 AndAlso Store.Named(saClass, saType, name) IsNot Nothing Then
                Fail(IMFERRORCODE.IMFERR_EXISTS, "There is already an item '" & name & "' of type " & saType)
            End If
        End Sub

        ' A new symbol on the diagram, with its definition found or made when its type has one.
        Friend Function AddSymbol(ByVal diagram As Rec, ByVal name As String, ByVal saType As Integer) As Rec
            CheckWrite(diagram, False)
            Dim meta As MetaItem = GetMetaItem(2, saType)
            If Not diagram.Meta.Symbols.Contains(saType) Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Symbol type " & saType & " is not allowed on diagram type " & diagram.Type)
            End If
            CheckName(2, saType, name)
            Dim symbol As Rec = Store.Add(2, saType, name, program.AuditId)
            symbol.Diagram = diagram.Id
            If meta.DefinitionType <> 0 Then
                Dim definition As Rec = Store.Named(3, meta.DefinitionType, name)
                If definition Is Nothing Then
                    definition = Store.Add(3, meta.DefinitionType, name, program.AuditId)
                End If
                symbol.DefId = definition.Id
            End If
            Store.Relations.Add({Store.RelationContains, diagram.Id, symbol.Id})
            Return symbol
        End Function

        ' Fails unless the item is still there and not checked out, and, to edit it, its type may be edited.
        Friend Sub CheckWrite(ByVal item As Rec, ByVal edit As Boolean)
            If Store.Find(item.Id) IsNot item Then
                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "Item " & item.Id & " is gone")
            End If
            If Store.CheckedOut.Contains(item.Id) OrElse Store.CheckedOut.Contains(item.Diagram) Then
                Fail(IMFERRORCODE.IMFERR_CHECKEDOUT, "Item " & item.Id & " is checked out")
            End If
            If edit AndAlso Not item.Meta.CanEdit Then
                Fail(IMFERRORCODE.IMFERR_DEFNOACCESS, "Items of type " & item.Type & " may not be edited")
            End If
        End Sub

        ' The SAProperty elements of a data XML as {name, value, fault}: names and choices as the type spells them, fault Nothing when good.
        Friend Function Normalise(ByVal meta As MetaItem, ByVal properties As IEnumerable(Of XElement)) As List(Of String())
            Dim result As New List(Of String())
            For Each element As XElement In properties
                Dim name As String = element.@SAPrpName, value As String = If(element.@SAPrpValue, "")
                Dim found As MetaProperty = meta.Prop(name)
                Dim fault As String = If(found Is Nothing, "unknown property", found.Check(value))
                result.Add({If(found Is Nothing, name, found.name), value, fault})
            Next
            Return result
        End Function

        Friend Sub Apply(ByVal item As Rec, ByVal values As List(Of String()))
            For Each pair As String() In values
                Store.Holder(item, pair(0)).Props(pair(0)) = pair(1)
            Next
        End Sub

        ' Sets the properties the elements name, or none when one is faulty.
        Friend Sub SetProperties(ByVal item As Rec, ByVal properties As IEnumerable(Of XElement))
            CheckWrite(item, True)
            Dim values As List(Of String()) = Normalise(item.Meta, properties)
            Dim faults As String() = values.Where(Function(v) v(2) IsNot Nothing).Select(Function(v) v(0) & ": " & v(2)).ToArray()
            If faults.Length > 0 Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, String.Join("; ", faults))
            End If
            Apply(item, values)
        End Sub

        ' Checks a data XML against a type: output is the normalised XML, each faulty property with SAError; fails when one is.
        Friend Function Validate(ByVal meta As MetaItem, ByVal ddId As Integer, ByVal name As String, ByVal xml As String, ByRef output As String) As List(Of String())
            Dim values As List(Of String()) = Normalise(meta, Parse(xml).Elements("SAProperty"))
            output = (<SAObject SAObjId=<%= ddId %> SAObjName=<%= name %> SAObjMinorTypeNum=<%= meta.TypeNumber %>>
                          <%= From v In values Select <SAProperty SAPrpName=<%= v(0) %> SAPrpValue=<%= v(1) %> SAError=<%= v(2) %>/> %>
                      </SAObject>).ToString(SaveOptions.DisableFormatting)
            If values.Any(Function(v) v(2) IsNot Nothing) Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Faulty properties: " & output)
            End If
            Return values
        End Function

        Friend Shared Function Parse(ByVal xml As String) As XElement
            Try
                Return XElement.Parse(xml)
            Catch exc As System.Xml.XmlException
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Not XML: " & exc.Message)
                Return Nothing
            End Try
        End Function

        ' <tag SAObjId SAObjName SAObjMinorTypeNum> with an SAProperty SAPrpName SAPrpValue for each property of the type
        Friend Function Element(ByVal tag As String, ByVal item As Rec) As XElement
            Return New XElement(tag, New XAttribute("SAObjId", item.Id), New XAttribute("SAObjName", item.Name), New XAttribute("SAObjMinorTypeNum", item.Type), PropertyElements(item))
        End Function

        Private Function PropertyElements(ByVal item As Rec) As IEnumerable(Of XElement)
            Return From p In item.Meta.MetaProperties Select <SAProperty SAPrpName=<%= p.name %> SAPrpValue=<%= Store.Value(item, p.name) %>/>
        End Function

        ' The image a symbol shows: that of its choice, else that of its type; "" when none.
        Friend Function DisplayImage(ByVal symbol As Rec) As String
            For Each p As MetaProperty In symbol.Meta.MetaProperties.Where(Function(m) m.List IsNot Nothing)
                Dim index As Integer = p.List.IndexOf(Store.Value(symbol, p.name))
                If index > 0 AndAlso p.List.ListItemValueDiagramImage(index) <> "" Then
                    Return p.List.ListItemValueDiagramImage(index)
                End If
            Next
            Return symbol.Meta.DiagramImage
        End Function

        Public Sub ExecuteReportString(ByRef data As String, ByVal report As String)
            data = ReportXml(Tabular(report).Select(AddressOf ReportItem)).ToString()
        End Sub

        ' Defines are NAME|value pairs (split by ";" or lines); each NAME in the report text is replaced by its value.
        Public Sub ExecuteReportStringEx(ByRef data As String, ByVal report As String, ByVal defines As String, ByVal stylesheet As String)
            For Each define As KeyValuePair(Of String, String) In ReadDefines(defines)
                report = Regex.Replace(report, "\b" & Regex.Escape(define.Key) & "\b", define.Value.Replace("$", "$$"))
            Next
            data = Transform(ReportXml(Tabular(report).Select(AddressOf ReportItem)), stylesheet)
        End Sub

        ' Reports the item named by the define SWGDDID: the XML beside htmlFile, and htmlFile through the stylesheet
        ' (the XML itself when there is none). A diagram's report links an SVG of it and its symbols' images, written beside.
        Public Sub ExecuteReport(ByVal htmlFile As String, ByVal reportName As String, ByVal showReport As Boolean, ByVal reportFile As String, ByVal defines As String, ByVal stylesheet As String)
            Dim define As String = Nothing, id As Integer
            If Not ReadDefines(defines).TryGetValue("SWGDDID", define) OrElse Not Integer.TryParse(define, id) Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "No item number SWGDDID among the defines '" & defines & "'")
            End If
            Dim item As Rec = Store.Item(id)
            htmlFile = LocalPath(htmlFile)
            Dim folder As String = Path.GetDirectoryName(htmlFile), baseName As String = Path.GetFileNameWithoutExtension(htmlFile)
            Dim element As XElement = ReportItem(item)
            If item.Cls = 1 Then
                File.WriteAllText(Path.Combine(folder, baseName & ".svg"), RenderSvg(Store, item))
                element.Add(<SASVGLink xlink:href=<%= baseName & ".svg" %>/>)
                For Each symbol As Rec In Store.SymbolsOf(item)
                    Dim symbolElement As XElement = ReportItem(symbol), image As String = DisplayImage(symbol), bytes As Byte() = Nothing
                    If image <> "" AndAlso Store.Files.TryGetValue(image, bytes) Then
                        File.WriteAllBytes(Path.Combine(folder, Path.ChangeExtension(image, ".jpg")), bytes)
                        symbolElement.Add(New XAttribute("Image", Path.ChangeExtension(image, ".jpg")))
                    End If
                    element.Add(symbolElement)
                Next
            End If
            element.Add(PropertyElements(item))
            Dim report As XElement = ReportXml({element})
            report.Save(Path.ChangeExtension(htmlFile, ".xml"))
            File.WriteAllText(htmlFile, Transform(report, stylesheet))
        End Sub

        Private Shared Function ReadDefines(ByVal defines As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For Each pair As String In If(defines, "").Split({";"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts As String() = pair.Split("|"c)
                If parts.Length <> 2 Then
                    Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "A define is NAME|value, not '" & pair & "'")
                End If
                result(parts(0).Trim()) = parts(1).Trim()
            Next
            Return result
        End Function

        Private Shared Function ReportItem(ByVal item As Rec) As XElement
            Return <SAItem Name=<%= item.Name %> Type=<%= item.Type %> Class=<%= item.Cls %> DDID=<%= item.Id %>/>
        End Function

        Private Shared Function ReportXml(ByVal items As IEnumerable(Of XElement)) As XElement
            Return <SAReport xmlns:xlink="http://www.w3.org/1999/xlink"><SALevel><%= items %></SALevel></SAReport>
        End Function

        Private Shared Function Transform(ByVal report As XElement, ByVal stylesheet As String) As String
            If String.IsNullOrEmpty(stylesheet) OrElse Not File.Exists(LocalPath(stylesheet)) Then
                Return report.ToString()
            End If
            Dim xslt As New System.Xml.Xsl.XslCompiledTransform()
            xslt.Load(LocalPath(stylesheet))
            Using writer As New StringWriter()
                xslt.Transform(report.CreateReader(), Nothing, writer)
                Return writer.ToString()
            End Using
        End Function

        Private Shared ReadOnly WhereClause As New Regex("WHERE\s+(""[^""]*""|\w+)\s*=\s*(""[^""]*""|[\w.-]+(?:\s*,\s*[\w.-]+)*)", RegexOptions.IgnoreCase)
        Private Shared ReadOnly SelectClause As New Regex("^\s*(SELECT\s*(""[^""]*""|\w+)(\s*,\s*(""[^""]*""|\w+))*)?\s*$", RegexOptions.IgnoreCase)

        ' Evaluates "TABULAR n { level Join level … }". An item level holds WHERE "Identity" = n and WHERE Class = Diagram|Symbol|Definition;
        ' a relation level WHERE RELATION = "contains"|"expands to" or WHERE "RELATION NUMBER" = a,b, followed either way; the items
        ' of the SELECT level (else the first) that lie on a whole chain are the result.
        Private Function Tabular(ByVal report As String) As List(Of Rec)
            Dim body As Match = Regex.Match(report, "^\s*TABULAR\b[^{]*\{(.*)\}\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not body.Success Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Not a TABULAR report: " & report)
            End If
            Dim levels As New List(Of List(Of Rec)), steps As New List(Of HashSet(Of Integer))
            Dim relations As HashSet(Of Integer) = Nothing, output As Integer = 0
            For Each level As String In Regex.Split(body.Groups(1).Value, "\bJoin\b", RegexOptions.IgnoreCase)
                Dim ids As HashSet(Of Integer) = Nothing, classes As HashSet(Of Integer) = Nothing, isRelation As Boolean = False
                For Each clause As Match In WhereClause.Matches(level)
                    Dim values As String() = clause.Groups(2).Value.Trim(""""c).Split(","c).Select(Function(v) v.Trim()).ToArray()
                    Select Case clause.Groups(1).Value.Trim(""""c).ToUpperInvariant()
                        Case "IDENTITY"
                            ids = New HashSet(Of Integer)(values.Select(Function(v) Store.Item(CInt(ReportNumber(v))).Id))
                        Case "CLASS"
                            classes = Lookup(values, Store.ClassNumbers)
                        Case "RELATION"
                            relations = Lookup(values, Store.RelationNumbers)
                            isRelation = True
                        Case "RELATION NUMBER"
                            relations = New HashSet(Of Integer)(values.Select(AddressOf ReportNumber))
                            isRelation = True
                        Case Else
                            Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Unknown field in report: " & clause.Value)
                    End Select
                Next
                Dim rest As String = WhereClause.Replace(level, "")
                If Not SelectClause.IsMatch(rest) OrElse (isRelation AndAlso (ids IsNot Nothing OrElse classes IsNot Nothing OrElse rest.Trim() <> "")) Then
                    Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Cannot read report level: " & level)
                End If
                If Not isRelation Then
                    If rest.Trim() <> "" Then output = levels.Count
                    Dim source As IEnumerable(Of Rec) = If(levels.Count = 0, Store.Objects.Values, Neighbours(levels.Last(), relations))
                    levels.Add(source.Where(Function(r) (ids Is Nothing OrElse ids.Contains(r.Id)) AndAlso (classes Is Nothing OrElse classes.Contains(r.Cls))).Distinct().ToList())
                    steps.Add(relations)
                    relations = Nothing
                End If
            Next
            If levels.Count = 0 OrElse relations IsNot Nothing Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "A report must end in an item level: " & report)
            End If
            For i As Integer = levels.Count - 1 To 1 Step -1
                Dim reached As List(Of Rec) = levels(i), relation As HashSet(Of Integer) = steps(i)
                levels(i - 1) = levels(i - 1).Where(Function(r) Neighbours({r}, relation).Intersect(reached).Any()).ToList()
            Next
            For i As Integer = 1 To levels.Count - 1
                levels(i) = levels(i).Intersect(Neighbours(levels(i - 1), steps(i))).ToList()
            Next
            Return levels(output).OrderBy(Function(r) r.Id).ToList()
        End Function

        Private Shared Function Lookup(ByVal values As String(), ByVal names As Dictionary(Of String, Integer)) As HashSet(Of Integer)
            Dim result As New HashSet(Of Integer)
            For Each value As String In values
                If Not names.ContainsKey(value) Then
                    Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Unknown name in report: " & value)
                End If
                result.Add(names(value))
            Next
            Return result
        End Function

        Private Shared Function ReportNumber(ByVal text As String) As Integer
            Dim number As Integer
            If Not Integer.TryParse(text, number) Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Not a number in report: " & text)
            End If
            Return number
        End Function

        ' The items related to any of items by a relation numbered in relations (any relation when Nothing), either way.
        Private Function Neighbours(ByVal items As IEnumerable(Of Rec), ByVal relations As HashSet(Of Integer)) As List(Of Rec)
            Dim ids As New HashSet(Of Integer)(items.Select(Function(r) r.Id)), result As New List(Of Rec)
            For Each relation As Integer() In Store.Relations.Where(Function(r) relations Is Nothing OrElse relations.Contains(r(0)))
                If ids.Contains(relation(1)) Then result.Add(Store.Find(relation(2)))
                If ids.Contains(relation(2)) Then result.Add(Store.Find(relation(1)))
            Next
            Return result
        End Function

        Public Function SetWorkspaceID(ByVal workspaceId As Integer) As Integer
            If Not Store.Workspaces.ContainsKey(workspaceId) Then
                Return IMFERRORCODE.IMFERR_NOTFOUND
            End If
            workspace = workspaceId
            Return IMFERRORCODE.IMFERR_NOERROR
        End Function

        Public Function GetWorkspaceID() As Integer
            Return workspace
        End Function

        Public Function GetWorkspaceName() As String
            Return Store.Workspaces(workspace)
        End Function

        ' <Workspaces><Workspace ID Name> with the others inside workspace 1</Workspaces>
        Public Function GetWorkspaceTree() As String
            Return (<Workspaces>
                        <Workspace ID="1" Name=<%= Store.Workspaces(1) %>>
                            <%= From w In Store.Workspaces Where w.Key <> 1 Select <Workspace ID=<%= w.Key %> Name=<%= w.Value %>/> %>
                        </Workspace>
                    </Workspaces>).ToString(SaveOptions.DisableFormatting)
        End Function

        Public Function IsEncyWorkspaceEnabled() As Boolean
            Return WorkspaceEnabled
        End Function
    End Class

End Namespace
