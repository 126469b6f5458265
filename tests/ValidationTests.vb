' Validation.
Public Class ValidationTests

    <Fact>
    Public Sub DataIsValidatedForNewAndLockedItemsAndChoicesAreListed()
        Dim app As SAapplication = OpenApp()
        Dim name As String = UniqueName("Returns")
        Dim output As String = ""
        Dim ddid As Long

        ' Validating by class and type under a new name creates the definition, returns 0 and
        ' hands its id back through ddid, which must match the keyed-name lookup.
        Assert.Equal(0L, app.ValidateUpdateDataByClassType(name, 3, 100, Props("Status", "Approved"), output, 4096, ddid))
        Assert.Equal(app.GetDefinitionIDByKeyedName(name, 100), ddid)
        Assert.Contains("SAPrpValue=""Approved""", app.GetXMLForItem(ddid))
        ' A data lock is taken before validating by id. ValidatingNeedsTheSessionsLock shows that
        ' the call is refused without one.
        app.GetDataLockForItem(ddid)
        Assert.Equal(0L, app.ValidateUpdateDataByID(ddid, name, Props("Owner", "Ops"), output, 4096))
        Assert.Contains("<SAProperty SAPrpName=""Owner"" SAPrpValue=""Ops"" />", app.GetXMLForItem(ddid))

        ' The diagram is locked before the symbol is placed, and that lock is also what lets the
        ' diagram and symbol validations below find the diagram.
        Dim diagram As Long = app.CreateDiagram(UniqueName("Refunds"), 1)
        app.GetDiagramLockForItem(diagram)
        Dim symbol As Long = app.CreateSymbol(diagram, UniqueName("Refund"), 10)
        Assert.Equal(0L, app.ValidateDiagramData(diagram, "Refunds", Props("Author", "Bob"), output, 4096))
        Assert.Equal(0L, app.ValidateSymbolData(CInt(symbol), diagram, "Refund", Props("Status", "Retired"), output, 4096))

        ' With zero ids, class 3 type 100 asks for the metamodel's Status choices, three items
        ' here.
        Assert.Equal(0L, app.ChoicesButton(0, 0, "", "", 3, 100, "Status", "", output, 4096))
        Assert.Equal(3, System.Xml.Linq.XElement.Parse(output).Elements("MetaListItem").Count())
        ' A semicolon-separated list given with a symbol narrows the choices to exactly those
        ' values, in the given order.
        Assert.Equal(0L, app.ChoicesButton(symbol, diagram, "", "", 2, 0, "Status", "Approved;Retired", output, 4096))
        Assert.Equal({"Approved", "Retired"}, System.Xml.Linq.XElement.Parse(output).Elements("MetaListItem").Select(Function(e) e.@Name).ToArray())
    End Sub

    <Fact>
    Public Sub UnknownPropertyAndValueOffItsListAreRefusedAndNothingIsStored()
        Dim app As SAapplication = OpenApp()
        Dim name As String = UniqueName("Audit")
        Dim ddid As Long = app.CreateDefinition(100, name)
        Dim output As String = ""
        Dim newId As Long

        app.GetDataLockForItem(ddid)
        Dim faulty As String = "<SAObject><SAProperty SAPrpName=""Colour"" SAPrpValue=""Red""/><SAProperty SAPrpName=""Status"" SAPrpValue=""Lost""/></SAObject>"
        ' Both faults are reported: the unknown Colour property and the off-list Status value each
        ' carry an SAError attribute in the output, and the call returns nonzero.
        Assert.NotEqual(0L, app.ValidateUpdateDataByID(ddid, name, faulty, output, 4096))
        Assert.Equal(2, System.Xml.Linq.XElement.Parse(output).Elements("SAProperty").Count(Function(e) e.@SAError IsNot Nothing))
        ' Nothing from the refused data is stored, so Status stays empty on the item.
        Assert.Contains("<SAProperty SAPrpName=""Status"" SAPrpValue="""" />", app.GetXMLForItem(ddid))

        Dim other As String = UniqueName("Audit")
        Assert.NotEqual(0L, app.ValidateUpdateDataByClassType(other, 3, 100, Props("Status", "Lost"), output, 4096, newId))
        ' A refused create leaves newId at 0 and creates no definition under that name.
        Assert.Equal(0L, newId)
        Assert.False(app.CheckDefinitionAlreadyExists(other, 100))

        ' Seeding output shows that a refused choices lookup clears it to an empty string.
        output = "stale"
        Assert.NotEqual(0L, app.ChoicesButton(ddid, 0, "", "", 3, 0, "Owner", "", output, 4096))
        Assert.Equal("", output)
    End Sub

    <Fact>
    Public Sub ValidatingNeedsTheSessionsLock()
        Dim app As SAapplication = OpenApp()
        Dim ddid As Long = app.CreateDefinition(100, UniqueName("Unlocked"))
        Dim diagram As Long = app.CreateDiagram(UniqueName("Unlocked"), 1)
        Dim output As String = ""

        ' Without GetDataLockForItem the data check fails to find the item among locked objects.
        ' Without GetDiagramLockForItem the diagram and symbol checks fail to get the diagram.
        Assert.Equal(SAapplication.Exceptions.Failedtofindobjectinlockedobjectcollection, Refused(Sub() app.ValidateUpdateDataByID(ddid, "x", Props("Owner", "Ops"), output, 4096)))
        Assert.Equal(SAapplication.Exceptions.Failedtogetdiagramobject, Refused(Sub() app.ValidateDiagramData(diagram, "x", Props("Author", "Bob"), output, 4096)))
        Assert.Equal(SAapplication.Exceptions.Failedtogetdiagramobject, Refused(Sub() app.ValidateSymbolData(1, diagram, "x", Props("Status", "Retired"), output, 4096)))
    End Sub
End Class
