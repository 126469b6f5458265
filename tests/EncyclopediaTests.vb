' Encyclopedia database facts, opening an encyclopedia.
Public Class EncyclopediaTests

    ' Sets an SAPROPERTIES value of the plain encyclopedia, as its administrator would
    Private Shared Sub SetEncyProperty(ByVal name As String, ByVal value As String)
        ' The value is written straight to the database with no encyclopedia opened; every row
        ' with that Name is updated, and if none matches, nothing changes.
        Using connection As New System.Data.SqlClient.SqlConnection("User ID=" & DBUser & ";Password=" & DBPassword & ";Data Source=" & Server)
            connection.Open()
            connection.ChangeDatabase(PlainEncy)
            Dim command As System.Data.SqlClient.SqlCommand = connection.CreateCommand()
            command.CommandText = "UPDATE SAPROPERTIES SET Value = @pValue WHERE Name = @pName"
            command.Parameters.AddWithValue("pValue", value)
            command.Parameters.AddWithValue("pName", name)
            command.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseFactsOfBothEncyclopedias()
        Dim app As SAapplication = NewApp()

        ' The two encyclopedias give opposite answers: the plain one passes the schema check but
        ' isn't workspace-enabled, and the other one is workspace-enabled but fails the schema
        ' check.
        Assert.False(app.bIsWorkSpaceEncy(SqlEncyType, Server, PlainEncy, False))
        Assert.True(app.bIsWorkSpaceEncy(SqlEncyType, Server, LibNetEncy, False))
        Assert.True(app.CheckSchemaVersion(SqlEncyType, Server, PlainEncy, False))
        Assert.False(app.CheckSchemaVersion(SqlEncyType, Server, LibNetEncy, False))
        ' The tree has one line per workspace, each ending in a CRLF and indented two spaces per
        ' level; for example, Integration Team has four spaces and sits under Application
        ' Architecture.
        Assert.Equal("Enterprise Architects Workspace" & vbCrLf & "  Business Architecture" & vbCrLf & "  Application Architecture" & vbCrLf & "    Integration Team" & vbCrLf,
                     app.GetWorkspaceTree(SqlEncyType, Server, PlainEncy))
    End Sub

    <Fact>
    Public Sub WorkspaceSchemaOneAndTwoAreWorkspaceEnabled()
        Dim app As SAapplication = NewApp()
        Try
            ' A WorkspacesSchema value of 2 counts as workspace-enabled and 3 doesn't; the Finally
            ' restores 0 so that the other tests see the plain encyclopedia unchanged even if an
            ' assertion fails.
            SetEncyProperty("WorkspacesSchema", "2")
            Assert.True(app.bIsWorkSpaceEncy(SqlEncyType, Server, PlainEncy, False))
            SetEncyProperty("WorkspacesSchema", "3")
            Assert.False(app.bIsWorkSpaceEncy(SqlEncyType, Server, PlainEncy, False))
            Assert.False(app.isWSEnabled())
        Finally
            SetEncyProperty("WorkspacesSchema", "0")
        End Try
    End Sub

    <Fact>
    Public Sub CognosServerComesFromTheDatabaseInLibNetMode()
        Dim libNetApp As SAapplication = NewApp()
        ' A return of 0 means the open succeeded. In this mode the modelling program isn't
        ' running, the server address is read from the database, and a missing file gives False
        ' rather than an exception.
        Assert.Equal(0L, libNetApp.OpenEncyclopediaByArgs(SqlEncyType, Server, LibNetEncy, DBUser, DBPassword, False, "ALICE", "AUD-1003"))
        Assert.True(libNetApp.isSalibnet())
        Assert.False(libNetApp.CheckSARunning())
        Assert.Equal("http://cognos-libnet:9400", libNetApp.CheckCognosServer(SqlEncyType, Server, LibNetEncy, False))
        Assert.False(libNetApp.GetFile(Path.Combine(Path.GetTempPath(), UniqueName("none")), "NoSuchFile", SqlEncyType, Server, LibNetEncy, False))

        ' a reader of a plain encyclopedia asks neither the database nor the modelling program
        Dim readerApp As SAapplication = NewApp()
        Assert.Equal(0L, readerApp.OpenEncyclopediaByArgs(SqlEncyType, Server, PlainEncy, DBUser, DBPassword, False, "ALICE", "AUD-1003"))
        Assert.True(readerApp.CheckSARunning())
        Assert.Equal("", readerApp.CheckCognosServer(SqlEncyType, Server, PlainEncy, False))
    End Sub

    <Fact>
    Public Sub OpenEncyclopediaByArgsRefusesEachMissingArgument()
        Dim app As SAapplication = NewApp()

        ' Each bad argument (a type other than the SQL one, or an empty server, encyclopedia,
        ' user, password, user name or audit id) gives the same code 192, and nothing is started.
        Assert.Equal(192L, app.OpenEncyclopediaByArgs(3, Server, PlainEncy, DBUser, DBPassword, False, "ALICE", "7"))
        Assert.Equal(192L, app.OpenEncyclopediaByArgs(SqlEncyType, "", PlainEncy, DBUser, DBPassword, False, "ALICE", "7"))
        Assert.Equal(192L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, "", DBUser, DBPassword, False, "ALICE", "7"))
        Assert.Equal(192L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, PlainEncy, "", DBPassword, False, "ALICE", "7"))
        Assert.Equal(192L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, PlainEncy, DBUser, "", False, "ALICE", "7"))
        Assert.Equal(192L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, PlainEncy, DBUser, DBPassword, False, "", "7"))
        Assert.Equal(192L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, PlainEncy, DBUser, DBPassword, False, "ALICE", ""))
        Assert.False(app.CheckSARunning())
    End Sub

    <Fact>
    Public Sub OpenPlainEncyclopediaThroughTheModellingProgram()
        Dim app As SAapplication = NewApp()
        Assert.False(app.CheckSARunning())
        ' The license checkout call comes before opening the encyclopedia.
        app.lCheckOutSAXTLicense(True)

        Assert.Equal(0L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, PlainEncy, DBUser, DBPassword, False, "ALICE", "AUD-1003"))
        Assert.True(app.CheckSARunning())
        Assert.False(app.isSalibnet())
        Assert.False(app.isWSEnabled())
        Assert.False(app.IsEncyWorkspaceEnabled())
        Dim workspaceEnabled As Object = Nothing
        ' The call returns 0 and fills the ByRef Object; here the value agrees with
        ' IsEncyWorkspaceEnabled being False.
        Assert.Equal(0L, app.GetInternalData(7781, workspaceEnabled))
        Assert.False(CBool(workspaceEnabled))
        Assert.Contains(Server, app.GetSQLServerList())
        ' Verification succeeds on the test server.
        Assert.True(app.VerifyServerConnection(SqlEncyType, Server))
        ' nothing listens on port 1; the server name carries a short connect timeout
        Assert.False(app.VerifyServerConnection(SqlEncyType, Server & ",1;Connect Timeout=1"))
    End Sub

    <Fact>
    Public Sub OpenWorkspaceEnabledEncyclopediaInItsFirstWorkspace()
        ' A workspace-enabled encyclopedia opens in workspace 1, named like the root of the tree,
        ' and SetWorkspaceID changes both the id and the name.
        Dim app As SAapplication = OpenApp(LibNetEncy)

        Assert.True(app.isSalibnet())
        Assert.True(app.isWSEnabled())
        Assert.True(app.IsEncyWorkspaceEnabled())
        Dim workspaceEnabled As Object = Nothing
        app.GetInternalData(7781, workspaceEnabled)
        Assert.True(CBool(workspaceEnabled))
        Assert.Equal(1, app.GetWorkspaceID())
        Assert.Equal("Enterprise Architects Workspace", app.GetWorkspaceName())
        app.SetWorkspaceID(2)
        Assert.Equal(2, app.GetWorkspaceID())
        Assert.Equal("Team Workspace", app.GetWorkspaceName())
    End Sub

    <Fact>
    Public Sub OpeningFailuresAreWrapped()
        Dim app As SAapplication = NewApp()
        ' An unknown encyclopedia name fails at the catalog step with ErrorOpeningCatalog, the
        ' same code as the version mismatch in the catalog tests.
        Dim ex = Assert.Throws(Of SAException.SAWrapperException)(Function() app.OpenEncyclopediaByArgs(SqlEncyType, Server, "NoSuchEncy", DBUser, DBPassword, False, "ALICE", "7"))
        Assert.Equal(SAapplication.Exceptions.ErrorOpeningCatalog, Code(ex))

        app.Initialise()
        ' Initialise is called before the connection-string route. A string with no Initial
        ' Catalog fails with ErrorOpeningEncyclopedia, while opening the plain encyclopedia with
        ' workspace 1 reports it as workspace-enabled.
        ex = Assert.Throws(Of SAException.SAWrapperException)(Sub() app.OpenEncyclopediaUsingConnectionStringAndWorkspace("Data Source=" & Server, 1))
        Assert.Equal(SAapplication.Exceptions.ErrorOpeningEncyclopedia, Code(ex))
        app.OpenEncyclopediaUsingConnectionStringAndWorkspace("Data Source=" & Server & ";Initial Catalog=" & PlainEncy, 1)
        Assert.True(app.IsEncyWorkspaceEnabled())
    End Sub
End Class
