' Definitions.
Public Class DefinitionTests

    <Fact>
    Public Sub DefinitionIsCreatedWithItsPropertiesFoundAndDeleted()
        Dim app As SAapplication = OpenApp()
        ' A name unique to each run matters because creating a definition with an existing name
        ' and type is refused, as the third test shows.
        Dim name As String = UniqueName("Order Handling")
        Dim ddid As Long = app.CreateDefinitionWithProps(100, name, Props("Owner", "Sales"))

        Assert.True(app.CheckDefinitionAlreadyExists(name, 100))
        ' Name and type 100 together find the id that the create call returned.
        Assert.Equal(ddid, app.GetDefinitionIDByKeyedName(name, 100))
        Assert.Contains("<SAProperty SAPrpName=""Owner"" SAPrpValue=""Sales"" />", app.GetXMLForItem(ddid))
        ' The filtered XML carries a UTF-16 declaration and lists every property of type 100, with
        ' the unset ones (Description, Status) written without an SAPrpValue attribute.
        Dim filtered As String = app.GetFilteredDefinitionsXML(name, 100)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""UTF-16"" ?><Class><SADefinition SAObjId=""" & ddid & """", filtered)
        Assert.Contains("<SADefinition SAObjId=""" & ddid & """ SAObjName=""" & name & """ SAObjMinorTypeNum=""100"">" &
                        "<SAProperty SAPrpName=""Description"" /><SAProperty SAPrpName=""Owner"" SAPrpValue=""Sales"" /><SAProperty SAPrpName=""Status"" /></SADefinition>", filtered)
        ' Definitions report SAClass 3, which is the class number passed to Delete below.
        Assert.StartsWith("<MetaItem SAClass=""3"" TypeNumber=""100""", app.GetMetaDataForItem(ddid))

        ' Delete takes an Integer id, hence the CInt. Afterwards the lookups report absence with
        ' False, 0 and an empty string rather than by throwing.
        app.Delete(CInt(ddid), 3)
        Assert.False(app.CheckDefinitionAlreadyExists(name, 100))
        Assert.Equal(0L, app.GetDefinitionIDByKeyedName(name, 100))
        Assert.Equal("", app.GetFilteredDefinitionsXML(name, 100))
    End Sub

    <Fact>
    Public Sub LockedDefinitionIsUpdatedAndFreedAndASecondLockIsRefused()
        Dim app As SAapplication = OpenApp()
        Dim other As SAapplication = OpenApp()
        Dim ddid As Long = app.CreateDefinition(100, UniqueName("Invoice"))

        Assert.Contains("SAObjMinorTypeNum=""100""", app.GetDataLockForItem(ddid))
        ' The lock is not re-entrant: the session that already holds it is refused just like the
        ' other session.
        Assert.Equal(SAapplication.Exceptions.Failedtoopenobjectpossiblybecauseitislocked, Refused(Sub() app.GetDataLockForItem(ddid)))
        Assert.Equal(SAapplication.Exceptions.Failedtoopenobjectpossiblybecauseitislocked, Refused(Sub() other.GetDataLockForItem(ddid)))
        ' A locked definition can't be deleted by either session.
        Assert.Equal(SAapplication.Exceptions.Failedtoopenobjectpossiblybecauseitislocked, Refused(Sub() app.Delete(CInt(ddid), 3)))
        Assert.Equal(SAapplication.Exceptions.Failedtoopenobjectpossiblybecauseitislocked, Refused(Sub() other.Delete(CInt(ddid), 3)))
        ' The other session fails with a different code, so updates need the caller's own lock and
        ' not just an open object.
        Assert.Equal(SAapplication.Exceptions.Failedtofindobjectinlockedobjectcollection, Refused(Sub() other.UpdateDataForItem(ddid, Props("Owner", "Ops"))))

        Assert.True(app.UpdateDataForItem(ddid, Props("Owner", "Ops")))
        ' The other session reads the new value without locking, so reads aren't blocked by the
        ' lock.
        Assert.Contains("SAPrpValue=""Ops""", other.GetXMLForItem(ddid))
        ' UpdateUnlockForItem writes and releases in one call; after it, the former holder's
        ' update fails with the same code as a session that never held the lock.
        Assert.True(app.UpdateUnlockForItem(ddid, Props("Owner", "Finance")))
        Assert.Contains("SAPrpValue=""Finance""", other.GetXMLForItem(ddid))
        Assert.Equal(SAapplication.Exceptions.Failedtofindobjectinlockedobjectcollection, Refused(Sub() app.UpdateDataForItem(ddid, Props("Owner", "Ops"))))

        ' Both UnlockForItem and ReleaseDefinition free the lock, since each following lock call
        ' would otherwise throw.
        other.GetDataLockForItem(ddid)
        Assert.True(other.UnlockForItem(ddid, ""))
        app.GetDataLockForItem(ddid)
        app.ReleaseDefinition(ddid)
        other.GetDataLockForItem(ddid)
    End Sub

    <Fact>
    Public Sub DuplicateNameLockedDefinitionAndValueOffTheListAreRefused()
        Dim app As SAapplication = OpenApp()
        Dim name As String = UniqueName("Shipping")
        Dim ddid As Long = app.CreateDefinition(100, name)

        ' Both create methods refuse a duplicate name and type, and the id lookup still returns
        ' the first definition.
        Assert.Equal(SAapplication.Exceptions.Errorcreatingdefinition, Refused(Sub() app.CreateDefinition(100, name)))
        Assert.Equal(SAapplication.Exceptions.Errorcreatingdefinition, Refused(Sub() app.CreateDefinitionWithProps(100, name, Props("Owner", "Ops"))))
        Assert.Equal(ddid, app.GetDefinitionIDByKeyedName(name, 100))

        ' This call succeeds without the caller taking a lock first.
        app.UpdateDefinitionProperty(ddid, "Status", "Retired")
        Assert.Contains("<SAProperty SAPrpName=""Status"" SAPrpValue=""Retired"" />", app.GetXMLForItem(ddid))
        Dim other As SAapplication = OpenApp()
        other.GetDataLockForItem(ddid)
        ' While another session holds the lock, the update fails with Failedtoopenobject.
        Assert.Equal(SAapplication.Exceptions.Failedtoopenobject, Refused(Sub() app.UpdateDefinitionProperty(ddid, "Owner", "Ops")))
        other.UnlockForItem(ddid, "")
        ' Once the lock is free, the same code is returned because "Lost" is not a listed Status
        ' value, while "Retired" was accepted; the stored value stays unchanged.
        Assert.Equal(SAapplication.Exceptions.Failedtoopenobject, Refused(Sub() app.UpdateDefinitionProperty(ddid, "Status", "Lost")))
        Assert.Contains("SAPrpValue=""Retired""", app.GetXMLForItem(ddid))
    End Sub
End Class
