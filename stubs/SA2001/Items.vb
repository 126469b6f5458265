' Stand-in for SA2001 (the modelling program; not the real library): the objects it hands out through
' COM: definitions, diagrams and symbols, collections of them, and its ISAImf calls.
Namespace SA2001

    ' A definition, diagram or symbol of an open encyclopedia.
    Friend Class SAItem
        Implements Definition, Diagram, Symbol

        Private ReadOnly ency As Encyclopedia
        Private ReadOnly item As Rec

        Friend Sub New(ByVal ency As Encyclopedia, ByVal item As Rec)
            Me.ency = ency
            Me.item = item
        End Sub

        Public ReadOnly Property ddId As Integer Implements Definition.ddId, Diagram.ddId, Symbol.ddId, Symbol.Handle
            Get
                Return item.Id
            End Get
        End Property

        Public ReadOnly Property name As String Implements Diagram.name, Symbol.name
            Get
                Return item.Name
            End Get
        End Property

        Public ReadOnly Property SAClass As Integer Implements Definition.SAClass, Diagram.SAClass
            Get
                Return item.Cls
            End Get
        End Property

        Public ReadOnly Property SAType As Integer Implements Definition.SAType, Diagram.SAType, Symbol.SAType
            Get
                Return item.Type
            End Get
        End Property

        ' Checked out, or of a type that may not be edited.
        Public ReadOnly Property IsReadOnly As Boolean Implements Definition.ReadOnly
            Get
                Return ency.Store.CheckedOut.Contains(item.Id) OrElse Not item.Meta.CanEdit
            End Get
        End Property

        Public ReadOnly Property AuditID As String Implements Diagram.AuditID
            Get
                Return item.AuditID
            End Get
        End Property

        Public ReadOnly Property MetaItem As MetaItem Implements Definition.MetaItem, Diagram.MetaItem, Symbol.MetaItem
            Get
                Return item.Meta
            End Get
        End Property

        ' <SAObject SAObjId SAObjName SAObjMinorTypeNum><SAProperty SAPrpName SAPrpValue/>…</SAObject>
        Public Function GetDataAsXML() As String Implements Definition.GetDataAsXML, Diagram.GetDataAsXML, Symbol.GetDataAsXML
            Return ency.Element("SAObject", item).ToString(SaveOptions.DisableFormatting)
        End Function

        ' Takes the SAProperty elements under the root.
        Public Sub SetDataAsXML(ByVal data As String) Implements Definition.SetDataAsXML, Diagram.SetDataAsXML, Symbol.SetDataAsXML
            ency.SetProperties(item, Encyclopedia.Parse(data).Elements("SAProperty"))
        End Sub

        Public Sub SetProperty(ByVal name As String, ByVal value As String) Implements Definition.SetProperty, Symbol.SetProperty
            ency.SetProperties(item, {<SAProperty SAPrpName=<%= name %> SAPrpValue=<%= value %>/>})
        End Sub

        ' Values are kept as they are set; saving fails when the item is gone or checked out.
        Public Sub Save() Implements Definition.Save, Diagram.Save, Symbol.Save
            ency.CheckWrite(item, False)
        End Sub

        Public Sub Delete() Implements Definition.Delete, Diagram.Delete
            ency.CheckWrite(item, False)
            ency.Store.Remove(item)
        End Sub

        ' <Class><SADefinition …/></Class>, or <Class><SADiagram …>properties, <SASymbol … SASymIdDef>…</SADiagram>
        ' and an SADefinition for each of the symbols' definitions</Class>.
        Public Function GetXML(ByRef xml As String) As Boolean Implements Definition.GetXML, Diagram.GetXML
            Dim root As XElement = <Class/>
            If item.Cls = 3 Then
                root.Add(ency.Element("SADefinition", item))
            Else
                Dim symbols As List(Of Rec) = ency.Store.SymbolsOf(item)
                Dim diagram As XElement = ency.Element("SADiagram", item)
                For Each symbol As Rec In symbols
                    diagram.Add(ency.Element("SASymbol", symbol))
                    diagram.Elements().Last().Add(New XAttribute("SASymIdDef", If(ency.Store.Find(symbol.DefId) Is Nothing, "", symbol.DefId.ToString())))
                Next
                root.Add(diagram, symbols.Select(Function(s) ency.Store.Find(s.DefId)).Where(Function(d) d IsNot Nothing).Distinct().Select(Function(d) ency.Element("SADefinition", d)))
            End If
            xml = root.ToString(SaveOptions.DisableFormatting)
            Return True
        End Function

        ' Applies the diagram's and its symbols' SAProperty values from XML shaped as GetXML gives it.
        Public Function SetXML(ByVal clientXML As String, ByVal previousXML As String) As String Implements Diagram.SetXML
            Dim root As XElement = Encyclopedia.Parse(clientXML)
            Dim diagram As XElement = If(root.Name = "SADiagram", root, root.Element("SADiagram"))
            If diagram Is Nothing Then
                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "No SADiagram in the XML")
            End If
            ency.SetProperties(item, diagram.Elements("SAProperty"))
            For Each element As XElement In diagram.Elements("SASymbol")
                Dim symbol As Rec = ency.Store.Find(CInt(Val(element.@SAObjId)))
                If symbol Is Nothing OrElse symbol.Diagram <> item.Id Then
                    Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No symbol " & element.@SAObjId & " on diagram " & item.Id)
                End If
                ency.SetProperties(symbol, element.Elements("SAProperty"))
            Next
            Dim xml As String = Nothing
            GetXML(xml)
            Return xml
        End Function

        Public Function CreateSymbol(ByVal name As String, ByVal saType As Integer) As Symbol Implements Diagram.CreateSymbol
            Return New SAItem(ency, ency.AddSymbol(item, name, saType))
        End Function

        ' Nothing when the diagram has no such symbol.
        Public Function GetSymbolById(ByVal ddId As Integer) As Symbol Implements Diagram.GetSymbolById
            Dim symbol As Rec = ency.Store.Find(ddId)
            If symbol Is Nothing OrElse symbol.Cls <> 2 OrElse symbol.Diagram <> item.Id Then
                Return Nothing
            End If
            Return New SAItem(ency, symbol)
        End Function
    End Class

    ' Items already made COM objects, so that they stay COM objects when enumerated.
    Friend Class ObjectList
        Implements SAObjects

        Private ReadOnly items As List(Of Object)

        Friend Sub New(ByVal items As List(Of Object))
            Me.items = items
        End Sub

        Public ReadOnly Property Count As Integer Implements SAObjects.Count
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements SAObjects.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Friend Class Imf
        Implements ISAImf

        Private ReadOnly ency As Encyclopedia
        Private ReadOnly opened As New Dictionary(Of Integer, Rec)     ' diagrams open as DGX, by handle

        Friend Sub New(ByVal ency As Encyclopedia)
            Me.ency = ency
        End Sub

        Private ReadOnly Property Store As Store
            Get
                Return ency.Store
            End Get
        End Property

        ' Relation 3 ("contains") joins a diagram to a symbol, 5 ("expands to") a symbol to a diagram.
        Public Function SAAddRelation(ByVal relation As Integer, ByVal fromId As Integer, ByVal toId As Integer) As Integer Implements ISAImf.SAAddRelation
            Return Code(Sub()
                            Dim fromClass As Integer = Store.Item(fromId).Cls, toClass As Integer = Store.Item(toId).Cls
                            If Not ((relation = Store.RelationContains AndAlso fromClass = 1 AndAlso toClass = 2) OrElse (relation = Store.RelationExpandsTo AndAlso fromClass = 2 AndAlso toClass = 1)) Then
                                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Relation " & relation & " cannot join item " & fromId & " to item " & toId)
                            End If
                            If FindRelation(relation, fromId, toId) >= 0 Then
                                Fail(IMFERRORCODE.IMFERR_EXISTS, "The relation is there already")
                            End If
                            Store.Relations.Add({relation, fromId, toId})
                        End Sub)
        End Function

        Public Function SADeleteRelation(ByVal relation As Integer, ByVal fromId As Integer, ByVal toId As Integer) As Integer Implements ISAImf.SADeleteRelation
            Return Code(Sub()
                            Dim index As Integer = FindRelation(relation, fromId, toId)
                            If index < 0 Then
                                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No such relation")
                            End If
                            Store.Relations.RemoveAt(index)
                        End Sub)
        End Function

        Private Function FindRelation(ByVal relation As Integer, ByVal fromId As Integer, ByVal toId As Integer) As Integer
            Return Store.Relations.FindIndex(Function(r) r(0) = relation AndAlso r(1) = fromId AndAlso r(2) = toId)
        End Function

        Public Function SAFileImport(ByVal externalFile As String, ByVal internalName As String) As Integer Implements ISAImf.SAFileImport
            Return Code(Sub()
                            If Not File.Exists(LocalPath(externalFile)) Then
                                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No file " & externalFile)
                            End If
                            Store.Files(internalName) = File.ReadAllBytes(LocalPath(externalFile))
                        End Sub)
        End Function

        Public Function SAFileExport(ByVal internalName As String, ByVal externalFile As String) As Integer Implements ISAImf.SAFileExport
            Return Code(Sub()
                            If Not Store.Files.ContainsKey(internalName) Then
                                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No file " & internalName & " in the encyclopedia")
                            End If
                            File.WriteAllBytes(LocalPath(externalFile), Store.Files(internalName))
                        End Sub)
        End Function

        Public Function SAFileDelete(ByVal internalName As String) As Integer Implements ISAImf.SAFileDelete
            Return If(Store.Files.Remove(internalName), IMFERRORCODE.IMFERR_NOERROR, IMFERRORCODE.IMFERR_NOTFOUND)
        End Function

        ' checkIn 0 checks the item out (freezes it), 1 checks it in.
        Public Function SAFreezeOrCheckOut(ByVal ddId As Integer, ByVal checkIn As Integer) As Integer Implements ISAImf.SAFreezeOrCheckOut
            Return Code(Sub()
                            Store.Item(ddId)
                            If checkIn <> 0 AndAlso checkIn <> 1 Then
                                Fail(IMFERRORCODE.IMFERR_INVALIDDATA, "Check out is 0, check in 1")
                            End If
                            If Not If(checkIn = 0, Store.CheckedOut.Add(ddId), Store.CheckedOut.Remove(ddId)) Then
                                Fail(IMFERRORCODE.IMFERR_CHECKEDOUT, "Item " & ddId & If(checkIn = 0, " is checked out already", " is not checked out"))
                            End If
                        End Sub)
        End Function

        Public Function SAOpenDiagramDGX(ByVal ddId As Integer, ByRef openAs As Integer) As Integer Implements ISAImf.SAOpenDiagramDGX
            Dim diagram As Rec = Nothing
            Dim result As Integer = Code(Sub() diagram = Store.Item(ddId, 1))
            If result = 0 Then
                openAs = Store.NextNumber()
                opened(openAs) = diagram
            End If
            Return result
        End Function

        Private Function OpenDiagram(ByVal openAs As Integer) As Rec
            If Not opened.ContainsKey(openAs) Then
                Fail(IMFERRORCODE.IMFERR_NOTFOUND, "No diagram open as " & openAs)
            End If
            Return opened(openAs)
        End Function

        ' "DGX File Name": the diagram's file name, made from its number.
        Public Function SAGetDiagramAttributeDGX(ByVal openAs As Integer, ByVal attribute As String, ByRef value As String, ByVal size As Integer) As Integer Implements ISAImf.SAGetDiagramAttributeDGX
            Dim diagram As Rec = Nothing
            Dim result As Integer = Code(Sub() diagram = OpenDiagram(openAs))
            If result = 0 AndAlso attribute <> "DGX File Name" Then
                result = IMFERRORCODE.IMFERR_NOTFOUND
            ElseIf result = 0 Then
                value = String.Format("D{0:D8}.DGX", diagram.Id)
            End If
            Return result
        End Function

        Public Function SACloseDiagramDGX(ByVal openAs As Integer) As Integer Implements ISAImf.SACloseDiagramDGX
            Return Code(Sub()
                            OpenDiagram(openAs)
                            opened.Remove(openAs)
                        End Sub)
        End Function

        Public Function SADiagramToSVG(ByVal openAs As Integer, ByVal fileName As String) As Integer Implements ISAImf.SADiagramToSVG
            Return Code(Sub() File.WriteAllText(LocalPath(fileName), RenderSvg(Store, OpenDiagram(openAs))))
        End Function

        ' How a symbol type is drawn on a diagram type; fails when the diagram type does not allow it.
        Public Function SAGetMetaItemInformation(ByVal diagramType As Integer, ByVal symbolType As Integer, ByRef copyOnDrop As Integer, ByRef hasDefinition As Integer, ByRef width As Integer, ByRef height As Integer, ByRef fontFlags As Integer, ByRef fontHeight As Integer, ByRef penStyle As Integer, ByRef textDrawFlags As Integer, ByRef flags As Integer, ByRef penColour As Integer, ByRef fillColour As Integer, ByRef fontColour As Integer) As Integer Implements ISAImf.SAGetMetaItemInformation
            Dim diagram As MetaItem = MetaItem.Find(1, diagramType), symbol As MetaItem = MetaItem.Find(2, symbolType)
            If diagram Is Nothing OrElse symbol Is Nothing OrElse Not diagram.Symbols.Contains(symbolType) Then
                Return IMFERRORCODE.IMFERR_NOTFOUND
            End If
            copyOnDrop = symbol.CopyOnDrop
            hasDefinition = If(symbol.DefinitionType = 0, 0, 1)
            width = symbol.Width
            height = symbol.Height
            fontFlags = 0
            fontHeight = 10
            penStyle = 0
            textDrawFlags = 1
            flags = 0
            penColour = 0
            fillColour = symbol.FillColour
            fontColour = 0
            Return IMFERRORCODE.IMFERR_NOERROR
        End Function

        ' The files-table names of a type's diagram and menu images, "" when it has none.
        Public Function SAGetImageFileNames(ByVal saClass As Integer, ByVal saType As Integer, ByRef diagramImage As String, ByVal diagramSize As Integer, ByRef menuImage As String, ByVal menuSize As Integer) As Integer Implements ISAImf.SAGetImageFileNames
            Dim meta As MetaItem = MetaItem.Find(saClass, saType)
            If meta Is Nothing Then
                Return IMFERRORCODE.IMFERR_NOTFOUND
            End If
            diagramImage = meta.DiagramImage
            menuImage = meta.MenuImage
            Return IMFERRORCODE.IMFERR_NOERROR
        End Function

        Public Function SACanBeEdited(ByVal saClass As Integer, ByVal saType As Integer) As Integer Implements ISAImf.SACanBeEdited
            Dim meta As MetaItem = MetaItem.Find(saClass, saType)
            Return If(meta IsNot Nothing AndAlso meta.CanEdit, IMFERRORCODE.IMFERR_NOERROR, IMFERRORCODE.IMFERR_DEFNOACCESS)
        End Function

        Public Function SACanBeNewed(ByVal saClass As Integer, ByVal saType As Integer) As Integer Implements ISAImf.SACanBeNewed
            Dim meta As MetaItem = MetaItem.Find(saClass, saType)
            Return If(meta IsNot Nothing AndAlso meta.CanNew, IMFERRORCODE.IMFERR_NOERROR, IMFERRORCODE.IMFERR_DEFNOACCESS)
        End Function
    End Class

End Namespace
