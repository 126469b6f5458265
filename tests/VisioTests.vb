' The Visio caller: the modelling program at once, the database login from SAService.exe.config.
Public Class VisioTests

    ' What the Visio service's installer writes beside the library
    Private Shared Sub WriteServiceConfig(ByVal password As String)
        ' The file is written beside the wrapper assembly, where the Visio caller reads its
        ' database login. Each test rewrites it, so the password under test is the one that gets
        ' read.
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(GetType(SAapplication).Assembly.Location), "SAService.exe.config"),
            "<configuration><system.runtime.remoting><application name=""SAServer""><connectionStrings>" &
            "<add name=""DBUser"" connectionString=""" & DBUser & """ /><add name=""DBPassword"" connectionString=""" & password & """ />" &
            "</connectionStrings></application></system.runtime.remoting></configuration>")
    End Sub

    <Fact>
    Public Sub VisioCallerOpensWithItsServiceLoginAndGetsTheVisioTemplatesXML()
        WriteServiceConfig(DBPassword)
        ' A CalledFromVisio session starts the modelling program when it is constructed, which
        ' CheckSARunning confirms before any encyclopedia is opened.
        Dim app As New SAapplication(InvocationCall.CalledFromVisio)
        Assert.True(app.CheckSARunning())

        Assert.Equal(0L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, PlainEncy, DBUser, DBPassword, False, "ALICE", "AUD-1003"))
        Dim ddid As Long = app.CreateDiagram(UniqueName("Visio"), 1)
        app.GetDiagramLockForItem(ddid)
        app.CreateSymbol(ddid, "Order", 10)
        Dim diagramXML As New System.Xml.XmlDocument()
        ' The Visio XML has a Class root holding the diagram with its symbols and the definitions
        ' they name, with no MetaItems section.
        diagramXML.LoadXml(app.GetDiagramXML(ddid))

        Assert.Equal("Order", diagramXML.SelectSingleNode("/Class/SADiagram/SASymbol/@SAObjName").Value)
        Assert.NotNull(diagramXML.SelectSingleNode("/Class/SADefinition[@SAObjName='Order']"))
        Assert.Null(diagramXML.SelectSingleNode("//MetaItems"))
    End Sub

    <Fact>
    Public Sub WrongDatabasePasswordSurfacesAsErrorOpeningCatalog()
        WriteServiceConfig("wrong")
        Dim app As New SAapplication(InvocationCall.CalledFromVisio)

        ' The wrong password fails at the database login. The wrapper reports ErrorOpeningCatalog
        ' and keeps the SqlException as the inner exception.
        Dim ex = Assert.Throws(Of SAException.SAWrapperException)(Function() app.GetEMAuditId(SqlEncyType, Server, "ALICE"))
        Assert.Equal(SAapplication.Exceptions.ErrorOpeningCatalog, Code(ex))
        Assert.IsType(Of System.Data.SqlClient.SqlException)(ex.InnerException)
    End Sub
End Class
