' Stand-in for SA2001 (the modelling program; not the real library): its metamodel, a small fixed one
' of its own. Classes: 1 diagram, 2 symbol, 3 definition.
Namespace SA2001

    Public Class MetaList
        Private ReadOnly values, diagramImages, menuImages As String()

        Friend Sub New(ByVal name As String, ByVal values As String(), ByVal withImages As Boolean)
            ListName = name
            Me.values = values
            diagramImages = values.Select(Function(v) If(withImages, name & v & ".jpg", "")).ToArray()
            menuImages = values.Select(Function(v) If(withImages, name & v & "Menu.jpg", "")).ToArray()
        End Sub

        Public ReadOnly Property ListName As String

        Public ReadOnly Property ListCount As Integer
            Get
                Return values.Length
            End Get
        End Property

        ' Items count from 1.
        Public Function ListItemValue(ByVal index As Integer) As String
            Return values(index - 1)
        End Function

        Public Function ListItemValueDiagramImage(ByVal index As Integer) As String
            Return diagramImages(index - 1)
        End Function

        Public Function ListItemValueMenuImage(ByVal index As Integer) As String
            Return menuImages(index - 1)
        End Function

        ' The item's number, 0 when the value is not in the list.
        Friend Function IndexOf(ByVal value As String) As Integer
            Return Array.FindIndex(values, Function(v) String.Equals(v, value, StringComparison.OrdinalIgnoreCase)) + 1
        End Function

        Friend ReadOnly Property Images As IEnumerable(Of String)
            Get
                Return diagramImages.Concat(menuImages)
            End Get
        End Property

        ' The items as <MetaList ListName><MetaListItem Name DiagramImage MenuImage/>…; only those in restrict when it holds any.
        Friend Function ToXml(ByVal restrict As IEnumerable(Of String)) As XElement
            Return <MetaList ListName=<%= ListName %>>
                       <%= From i In Enumerable.Range(0, values.Length)
                           Where Not restrict.Any() OrElse restrict.Contains(values(i), StringComparer.OrdinalIgnoreCase)
                           Select <MetaListItem Name=<%= values(i) %> DiagramImage=<%= diagramImages(i) %> MenuImage=<%= menuImages(i) %>/> %>
                   </MetaList>
        End Function
    End Class

    Public Class MetaProperty
        Friend Sub New(ByVal name As String, ByVal list As MetaList)
            Me.name = name
            Me.List = list
        End Sub

        Public ReadOnly Property name As String
        ' Nothing when the property has no choice list.
        Public ReadOnly Property List As MetaList

        ' Nothing when the value may be taken, else the fault; gives the list's own spelling of a choice.
        Friend Function Check(ByRef value As String) As String
            If List Is Nothing OrElse String.IsNullOrEmpty(value) Then
                Return Nothing
            End If
            Dim index As Integer = List.IndexOf(value)
            If index = 0 Then
                Return "value '" & value & "' is not in the list " & List.ListName
            End If
            value = List.ListItemValue(index)
            Return Nothing
        End Function
    End Class

    Public Class MetaItem
        Private Shared ReadOnly Status As New MetaList("Status", {"Proposed", "Approved", "Retired"}, True)
        Private Shared ReadOnly Priority As New MetaList("Priority", {"High", "Medium", "Low"}, False)

        ' The whole metamodel. Diagram types list the symbol types allowed on them.
        Friend Shared ReadOnly All As MetaItem() = {
            New MetaItem(1, 1, "Process Diagram", 0, "Description,Author") With {.Symbols = {10, 11, 12}},
            New MetaItem(1, 2, "Organization Chart", 0, "Description,Author") With {.Symbols = {20, 21, 30}},
            New MetaItem(1, 3, "Strategy Map", 0, "Description,Priority") With {.Symbols = {30, 20}, .CanNew = False},
            New MetaItem(2, 10, "Process", 100, "Description,Status") With {.Width = 120, .Height = 60, .FillColour = &HCCFFFF, .DiagramImage = "Process.jpg", .MenuImage = "ProcessMenu.jpg"},
            New MetaItem(2, 11, "Decision", 0, "Description") With {.Width = 80, .Height = 80, .FillColour = &HFFE0C0},
            New MetaItem(2, 12, "Flow", 0, "Description") With {.Width = 100, .Height = 10, .CopyOnDrop = 1},
            New MetaItem(2, 20, "Organization Unit", 200, "Description,Location") With {.Width = 140, .Height = 60, .FillColour = &HC0FFC0, .DiagramImage = "OrganizationUnit.jpg", .MenuImage = "OrganizationUnitMenu.jpg"},
            New MetaItem(2, 21, "Role", 201, "Description") With {.Width = 100, .Height = 50},
            New MetaItem(2, 30, "Goal", 300, "Description,Priority") With {.Width = 120, .Height = 60, .FillColour = &HC0C0FF},
            New MetaItem(3, 100, "Process", 0, "Description,Owner,Status"),
            New MetaItem(3, 200, "Organization Unit", 0, "Description,Location"),
            New MetaItem(3, 201, "Role", 0, "Description,Responsibility") With {.CanEdit = False},
            New MetaItem(3, 300, "Goal", 0, "Description,Priority") With {.CanNew = False}}

        Friend ReadOnly SAClass As Integer
        Friend Symbols As Integer() = {}
        Friend CanEdit As Boolean = True
        Friend CanNew As Boolean = True
        Friend Width As Integer = 100
        Friend Height As Integer = 60
        Friend FillColour As Integer = &HFFFFFF
        Friend CopyOnDrop As Integer
        Friend DiagramImage As String = ""
        Friend MenuImage As String = ""

        Private Sub New(ByVal saClass As Integer, ByVal number As Integer, ByVal name As String, ByVal definitionType As Integer, ByVal properties As String)
            Me.SAClass = saClass
            TypeNumber = number
            TypeName = name
            Me.DefinitionType = definitionType
            MetaProperties = properties.Split(","c).Select(Function(p) New MetaProperty(p, If(p = "Status", Status, If(p = "Priority", Priority, Nothing)))).ToArray()
        End Sub

        Public ReadOnly Property TypeName As String
        Public ReadOnly Property TypeNumber As Integer
        ' The definition type of a symbol type, 0 when it has none.
        Public ReadOnly Property DefinitionType As Integer
        Public ReadOnly Property MetaProperties As MetaProperty()

        ' <MetaItem SAClass TypeNumber TypeName DefinitionType><MetaProperty Name>[<MetaList>]</MetaProperty>…</MetaItem>
        Public Function GetMetaDataXML() As String
            Return (<MetaItem SAClass=<%= SAClass %> TypeNumber=<%= TypeNumber %> TypeName=<%= TypeName %> DefinitionType=<%= DefinitionType %>>
                        <%= From p In MetaProperties Select <MetaProperty Name=<%= p.name %>><%= If(p.List Is Nothing, Nothing, p.List.ToXml({})) %></MetaProperty> %>
                    </MetaItem>).ToString(SaveOptions.DisableFormatting)
        End Function

        Friend Function Prop(ByVal name As String) As MetaProperty
            Return MetaProperties.FirstOrDefault(Function(p) String.Equals(p.name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Shared Function Find(ByVal saClass As Integer, ByVal saType As Integer) As MetaItem
            Return All.FirstOrDefault(Function(m) m.SAClass = saClass AndAlso m.TypeNumber = saType)
        End Function

        ' Every image file name the metamodel uses.
        Friend Shared ReadOnly Property ImageNames As IEnumerable(Of String)
            Get
                Return All.SelectMany(Function(m) {m.DiagramImage, m.MenuImage}).Concat(Status.Images).Where(Function(n) n <> "").Distinct()
            End Get
        End Property
    End Class

End Namespace
