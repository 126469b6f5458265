' Diagrams and symbols.
Public Class DiagramTests

    ''' <summary>
    ''' Parsing the text also checks that the returned XML is well formed, because LoadXml throws if
    ''' it is not.
    ''' </summary>
    Private Shared Function Load(ByVal xml As String) As System.Xml.XmlDocument
        Dim document As New System.Xml.XmlDocument()
        document.LoadXml(xml)
        Return document
    End Function

    ''' <summary>
    ''' Joins three attribute values into one string: for example HasDef "1", CreateDef "1" and
    ''' EditDef "0" give "110". It throws if the node or any of the attributes is missing.
    ''' </summary>
    Private Shared Function Flags(ByVal metaItem As System.Xml.XmlNode) As String
        Return metaItem.Attributes("HasDef").Value & metaItem.Attributes("CreateDef").Value & metaItem.Attributes("EditDef").Value
    End Function

    <Fact>
    Public Sub DiagramWithSymbolsGivesCustomisedXMLWithSymbolTypesAndImages()
        Dim app As SAapplication = OpenApp()
        ' Only diagram types 1 and 2 can be created, and the tests below use these two.
        Assert.Equal("<DiagramTypes><DiagramType TypeName=""Process Diagram"" TypeNumber=""1"" /><DiagramType TypeName=""Organization Chart"" TypeNumber=""2"" /></DiagramTypes>", app.DiagramsThatCanBeNewed())
        Dim name As String = UniqueName("Order Process")
        ' CreateDiagram takes the name before the type, which is the reverse of CreateDefinition's
        ' order.
        Dim ddid As Long = app.CreateDiagram(name, 1)
        Assert.True(app.CheckDiagramAlreadyExists(name, 1))
        ' The lock is taken first because creating symbols and reading the diagram XML fail
        ' without it, as the lock test shows.
        Assert.True(app.GetDiagramLockForItem(ddid))
        Dim processName As String = UniqueName("Take Order")
        ' A type 10 symbol brings a type 100 definition with the same name, whose id appears as
        ' the symbol's SASymIdDef; type 11 maps to no definition type (0).
        Dim process As Long = app.CreateSymbol(ddid, processName, 10)
        Dim decision As Long = app.CreateSymbol(ddid, UniqueName("Credit Ok"), 11)
        ' SetSymbolDataAsXML takes the symbol id first and the diagram id second.
        app.SetSymbolDataAsXML(process, ddid, Props("Status", "Approved"))

        ' Passing True adds the MetaItems section; the plain call checked at the end of this test
        ' leaves it out.
        Dim document As System.Xml.XmlDocument = Load(app.GetDiagramXML(ddid, True))
        Assert.Equal(2, document.SelectNodes("/Class/SADiagram/SASymbol").Count)
        Dim symbol As System.Xml.XmlNode = document.SelectSingleNode("/Class/SADiagram/SASymbol[@SAObjId='" & process & "']")
        Assert.Equal(app.GetDefinitionIDByKeyedName(processName, 100).ToString(), symbol.Attributes("SASymIdDef").Value)
        Assert.Equal("Approved", symbol.SelectSingleNode("SAProperty[@SAPrpName='Status']/@SAPrpValue").Value)
        ' Symbols refer to their definitions by id only, and no SADefinition elements are
        ' embedded.
        Assert.Null(document.SelectSingleNode("//SADefinition"))
        ' Types used by symbols on the diagram sit under DisplayedMetaItems, and type 12, which no
        ' symbol uses, sits under NonDisplayedMetaItems with Arrow set to 1.
        Dim shown As System.Xml.XmlNode = document.SelectSingleNode("/Class/MetaItems/DisplayedMetaItems/MetaItem[@TypeNumber='10']")
        Assert.Equal("111", Flags(shown))
        ' A list value can carry an image: its file name is an attribute and its content is base64
        ' text, checked here only by its first decoded byte.
        Dim image As System.Xml.XmlNode = shown.SelectSingleNode("MetaProperty[@Name='Status']/MetaList/MetaListItem[@Name='Approved']/DiagramImage")
        Assert.Equal("StatusApproved.jpg", image.Attributes("Name").Value)
        Assert.Equal(&HFF, Convert.FromBase64String(image.InnerText)(0))
        Assert.Equal("000", Flags(document.SelectSingleNode("/Class/MetaItems/DisplayedMetaItems/MetaItem[@TypeNumber='11']")))
        Assert.Equal("1", document.SelectSingleNode("/Class/MetaItems/NonDisplayedMetaItems/MetaItem[@TypeNumber='12']/@Arrow").Value)
        Assert.Null(Load(app.GetDiagramXML(ddid)).SelectSingleNode("//MetaItems"))

        ' The symbol whose Status was set reports Status, and the other symbol reports an empty
        ' string rather than throwing.
        Assert.Equal("Status", app.GetDisplayedPropertyName(CInt(process), CInt(ddid)))
        Assert.Equal("", app.GetDisplayedPropertyName(CInt(decision), CInt(ddid)))
        Assert.Equal(100, app.GetDefinitionTypeForSymbol(10))
        Assert.Equal(0, app.GetDefinitionTypeForSymbol(11))
    End Sub

    <Fact>
    Public Sub EditAndCreateFlagsFollowTheDefinitionTypeAndUnshownTypesCarryTheirImage()
        Dim app As SAapplication = OpenApp()
        Dim ddid As Long = app.CreateDiagram(UniqueName("Head Office"), 2)
        app.GetDiagramLockForItem(ddid)
        app.CreateSymbol(ddid, UniqueName("Clerk"), 21)
        app.CreateSymbol(ddid, UniqueName("Grow"), 30)

        Dim document As System.Xml.XmlDocument = Load(app.GetDiagramXML(ddid, True))
        ' Type 21 has a definition and can create one but not edit it ("110"), while type 30 can
        ' edit but not create ("101").
        Assert.Equal("110", Flags(document.SelectSingleNode("//DisplayedMetaItems/MetaItem[@TypeNumber='21']")))
        Assert.Equal("101", Flags(document.SelectSingleNode("//DisplayedMetaItems/MetaItem[@TypeNumber='30']")))
        ' A type that no symbol uses still carries its list item's diagram image and a non-empty
        ' menu image.
        Dim unshown As System.Xml.XmlNode = document.SelectSingleNode("//NonDisplayedMetaItems/MetaItem[@TypeNumber='20']")
        Assert.Equal("111", Flags(unshown))
        Assert.Equal("OrganizationUnit.jpg", unshown.SelectSingleNode("MetaListItem[@Name='Organization Unit']/DiagramImage/@Name").Value)
        Assert.NotEmpty(unshown.SelectSingleNode("MetaListItem/MenuImage").InnerText)
    End Sub

    <Fact>
    Public Sub DiagramAndSymbolDataAreWrittenOnTheLockedDiagram()
        Dim app As SAapplication = OpenApp()
        Dim ddid As Long = app.CreateDiagram(UniqueName("Billing"), 1)
        app.GetDiagramLockForItem(ddid)
        Dim symbolName As String = UniqueName("Send Bill")
        Dim symbol As Long = app.CreateSymbol(ddid, symbolName, 11)

        ' Diagram properties can be written once the diagram is locked, with no separate
        ' properties lock.
        app.SetDiagramDataAsXML(ddid, Props("Author", "Alice"))
        Assert.Contains("<SAProperty SAPrpName=""Author"" SAPrpValue=""Alice"" />", app.GetDiagramDataAsXML(ddid))
        app.UpdateSymbolProperty(ddid, symbol, symbolName, 11, "Description", "Monthly")
        Assert.Contains("SAPrpValue=""Monthly""", app.GetSymbolDataAsXML(symbol, ddid))
        ' An unknown symbol id gives an empty string.
        Assert.Equal("", app.GetSymbolDataAsXML(-1, ddid))
        ' Diagrams report SAClass 1 and symbols SAClass 2, matching the class numbers Delete
        ' takes.
        Assert.StartsWith("<MetaItem SAClass=""1"" TypeNumber=""1""", app.GetDiagramMetaItemAsXML(ddid))
        Assert.StartsWith("<MetaItem SAClass=""2"" TypeNumber=""11""", app.GetSymbolMetaDataAsXML(symbol, ddid))

        ' Editing the XML round-trips: SelectSingleNode needs the empty Description elements to
        ' exist or SetAttribute throws, and SaveDiagram returns exactly the XML it was given.
        Dim document As System.Xml.XmlDocument = Load(app.GetDiagramXML(ddid))
        CType(document.SelectSingleNode("/Class/SADiagram/SAProperty[@SAPrpName='Description']"), System.Xml.XmlElement).SetAttribute("SAPrpValue", "Invoices")
        CType(document.SelectSingleNode("/Class/SADiagram/SASymbol/SAProperty[@SAPrpName='Description']"), System.Xml.XmlElement).SetAttribute("SAPrpValue", "Weekly")
        Assert.Equal(document.OuterXml, app.SaveDiagram(ddid, document.OuterXml))
        Assert.Contains("SAPrpValue=""Invoices""", app.GetDiagramDataAsXML(ddid))
        Assert.Contains("SAPrpValue=""Weekly""", app.GetSymbolDataAsXML(symbol, ddid))
    End Sub

    <Fact>
    Public Sub DiagramNeedsTheSessionsLockAndASecondLockIsRefused()
        Dim app As SAapplication = OpenApp()
        Dim other As SAapplication = OpenApp()
        Dim ddid As Long = app.CreateDiagram(UniqueName("Hiring"), 1)

        ' Before the diagram lock, reading and adding symbols fail, and the properties lock can't
        ' be taken either.
        Assert.Equal(SAapplication.Exceptions.Failedtogetdiagramobject, Refused(Sub() app.GetDiagramXML(ddid)))
        Assert.Equal(SAapplication.Exceptions.Failedtogetdiagramobject, Refused(Sub() app.CreateSymbol(ddid, "Interview", 10)))
        Assert.Equal(SAapplication.Exceptions.Failedtoopenobjectpossiblybecauseitislocked, Refused(Sub() app.GetLockForDiagram(ddid)))

        app.GetDiagramLockForItem(ddid)
        ' A second diagram lock is refused with one code in the same session and with another code
        ' in a second session.
        Assert.Equal(SAapplication.Exceptions.Diagramisalreadylocked, Refused(Sub() app.GetDiagramLockForItem(ddid)))
        Assert.Equal(SAapplication.Exceptions.Failedtogetdiagramobject, Refused(Sub() other.GetDiagramLockForItem(ddid)))
        ' The properties lock is separate from the diagram lock: taking it twice is refused until
        ' ReleaseDiagramProperties frees it.
        app.GetLockForDiagram(ddid)
        Assert.Equal(SAapplication.Exceptions.DiagramPropertiesLocked, Refused(Sub() app.GetLockForDiagram(ddid)))
        app.ReleaseDiagramProperties(ddid)
        app.GetLockForDiagram(ddid)

        ' Releasing the diagram object frees it for the other session even though the properties
        ' lock was taken again and not released.
        app.ReleaseDiagramObject(ddid)
        Assert.True(other.GetDiagramLockForItem(ddid))
    End Sub

    <Fact>
    Public Sub DiagramListsFilterByNameAndTypeAndRefuseDuplicates()
        Dim app As SAapplication = OpenApp()
        Dim name As String = UniqueName("Payroll")
        Dim ddid As Long = app.CreateDiagram(name, 1)

        ' Every listed diagram is an empty SADiagram element carrying its name, DDID, class 1,
        ' type and audit id.
        Dim expected As String = "<SADiagram Name=""" & name & """ DDID=""" & ddid & """ Class=""1"" Type=""1"" AuditID=""7"" />"
        Assert.Contains(expected, app.GetAllDiagramXML())
        ' A trailing "*" acts as a wildcard on the first ten characters; a filter that matches
        ' nothing gives an empty string rather than an empty Class element.
        Assert.Equal("<?xml version=""1.0"" encoding=""UTF-16"" ?><Class>" & expected & "</Class>", app.GetFilteredDiagramXML(name.Substring(0, 10) & "*", 1))
        Assert.Equal("", app.GetFilteredDiagramXML(name, 2))
        ' The existence check and the duplicate refusal both key on name and type together.
        Assert.False(app.CheckDiagramAlreadyExists(name, 2))
        Assert.Equal(SAapplication.Exceptions.Errorcreatingdiagram, Refused(Sub() app.CreateDiagram(name, 1)))
    End Sub

    <Fact>
    Public Sub ChildDiagramIsAttachedToASymbolAndDetached()
        Dim app As SAapplication = OpenApp()
        Dim ddid As Long = app.CreateDiagram(UniqueName("Sales"), 1)
        Dim child As Long = app.CreateDiagram(UniqueName("Sales Detail"), 1)
        app.GetDiagramLockForItem(ddid)
        Dim symbol As Long = app.CreateSymbol(ddid, UniqueName("Quote"), 10)
        Dim children As New Collection()

        ' A return of 0 means success for both attach and detach; detaching a second time gives a
        ' non-zero code instead of an exception.
        Assert.Equal(0L, app.CreateChildDiagram(5, CInt(symbol), CInt(child)))
        app.GetChildDiagramsDDIDForSymbolId(New SALibnetProps(), symbol.ToString(), children)
        ' The ids come back as strings in a one-based VB Collection.
        Assert.Equal(child.ToString(), children(1))
        Assert.Equal(0L, app.DetachChildDiagram(5, CInt(symbol), CInt(child)))
        Assert.NotEqual(0L, app.DetachChildDiagram(5, CInt(symbol), CInt(child)))
        ' The collection is cleared so that the zero count reflects only the second call.
        children.Clear()
        app.GetChildDiagramsDDIDForSymbolId(New SALibnetProps(), symbol.ToString(), children)
        Assert.Equal(0, children.Count)
    End Sub

    <Fact>
    Public Sub DiagramIsDeletedUnlessCheckedOut()
        Dim app As SAapplication = OpenApp()
        Dim name As String = UniqueName("Archive")
        Dim ddid As Long = app.CreateDiagram(name, 1)
        Dim kept As Long = app.CreateDiagram(UniqueName("Kept"), 1)

        app.Delete(CInt(ddid), 1)
        Assert.False(app.CheckDiagramAlreadyExists(name, 1))
        ' A checked-out diagram can't be deleted, yet a fresh session can still take its diagram
        ' lock, so checkout doesn't hold that lock.
        Assert.True(app.CheckOut(kept, "PC1", ""))
        Assert.Equal(SAapplication.Exceptions.FailedtoDeleteObject, Refused(Sub() app.Delete(CInt(kept), 1)))
        Assert.True(OpenApp().GetDiagramLockForItem(kept))
    End Sub
End Class
