' Enterprise catalog, through the SQL Server stand-in.
Public Class CatalogTests

    <Fact>
    Public Sub AuditIdAndEncyclopediasOfAUserThroughNestedGroups()
        Dim app As SAapplication = NewApp()

        ' The audit id is found for a lower-case user name, while later calls pass upper case, so
        ' the catalog matches user names without regard to case.
        Assert.Equal("AUD-1003", app.GetEMAuditId(SqlEncyType, Server, "alice"))
        Dim aliceEncys As String = app.GetEMEncys(SqlEncyType, Server, "alice", "SAXT 11.4")
        Assert.Contains("<Ency>ElvatorEncy</Ency>", aliceEncys)
        Assert.Contains("<Ency>ElvatorLibNet</Ency>", aliceEncys)
        ' The first user's list holds both encyclopedias and this user's list holds only one, so
        ' the result depends on the user and not just on the catalog contents; each name comes
        ' inside its own Ency element.
        Dim bobEncys As String = app.GetEMEncys(SqlEncyType, Server, "BOB", "SAXT 11.4")
        Assert.Contains("<Ency>ElvatorEncy</Ency>", bobEncys)
        Assert.DoesNotContain("ElvatorLibNet", bobEncys)
    End Sub

    <Fact>
    Public Sub CatalogOfAnotherVersionIsRefused()
        ' A version string that doesn't match the catalog makes the call throw the wrapper
        ' exception instead of returning an empty list, and Code reads the error number carried by
        ' that exception.
        Dim ex = Assert.Throws(Of SAException.SAWrapperException)(Function() NewApp().GetEMEncys(SqlEncyType, Server, "ALICE", "SAXT 9.0"))
        Assert.Equal(SAapplication.Exceptions.ErrorOpeningCatalog, Code(ex))
    End Sub

    <Fact>
    Public Sub UserEncyclopediaXMLIsInsertedThenUpdated()
        Dim app As SAapplication = NewApp()
        ' The stored row is removed straight through SQL so that the first read below can expect
        ' an empty result on every run; the test relies on user id 4 and encyclopedia id 2 being
        ' the keys of the user and encyclopedia named below.
        Using connection As New System.Data.SqlClient.SqlConnection("User ID=" & DBUser & ";Password=" & DBPassword & ";Data Source=" & Server)
            connection.Open()
            connection.ChangeDatabase("ElvatorEnterpriseCatalog")
            Dim command As System.Data.SqlClient.SqlCommand = connection.CreateCommand()
            command.CommandText = "DELETE FROM XTUserEncyXML WHERE UserID = @pUserID AND EncyID = @pEncyID"
            command.Parameters.AddWithValue("pUserID", "4")
            command.Parameters.AddWithValue("pEncyID", "2")
            command.ExecuteNonQuery()
        End Using

        ' A missing row gives an empty string, not an exception.
        Assert.Equal("", app.GetEMUserEncyXML(SqlEncyType, Server, "ALICE", "bob", "elvatorlibnet"))
        ' The first set inserts a row under lower-case names, and the read that follows uses
        ' different case, so both keys are matched without regard to case.
        app.SetEMUserEncyXML(SqlEncyType, Server, "ALICE", "<Settings>first</Settings>", "bob", "elvatorlibnet")
        Assert.Equal("<Settings>first</Settings>", app.GetEMUserEncyXML(SqlEncyType, Server, "ALICE", "BOB", "ElvatorLibNet"))
        ' A second set on the same key replaces the stored XML instead of adding a row, so the
        ' read returns only the newer value.
        app.SetEMUserEncyXML(SqlEncyType, Server, "ALICE", "<Settings>second</Settings>", "BOB", "ElvatorLibNet")
        Assert.Equal("<Settings>second</Settings>", app.GetEMUserEncyXML(SqlEncyType, Server, "ALICE", "BOB", "ElvatorLibNet"))
        ' the seeded row of ALICE on ElvatorEncy is another user's and encyclopedia's
        Assert.Contains("Enterprise Architects Workspace", app.GetEMUserEncyXML(SqlEncyType, Server, "ALICE", "ALICE", "ElvatorEncy"))
    End Sub
End Class
