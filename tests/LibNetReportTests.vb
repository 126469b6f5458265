' The report calls in LibNet mode, reading what the modelling program wrote.
Public Class LibNetReportTests

    ' A LibNet session (no licence call, so the modelling program is not started) and its properties
    Private Shared Function OpenLibNet(ByRef props As SALibnetProps) As SAapplication
        Dim app As SAapplication = NewApp()
        ' The encyclopedia name alone decides LibNet mode, which isSalibnet then reports.
        Assert.Equal(0L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, LibNetEncy, DBUser, DBPassword, False, "ALICE", "7"))
        Assert.True(app.isSalibnet())
        ' These props describe the session just opened and go to every LibNet call below. ByRef
        ' hands them back beside the session.
        props = New SALibnetProps With {.IsSalibnet = True, .EncyName = LibNetEncy, .ServerName = Server, .WSid = 1, .User = "ALICE"}
        Return app
    End Function

    <Fact>
    Public Sub LibNetReportsReadWhatTheModellingProgramWrote()
        ' The model is written through a separate modelling session on the same LibNet
        ' encyclopedia, then read through the LibNet session opened next, so every lookup here
        ' reads data another session wrote.
        Dim m As ReportTests.Model = ReportTests.BuildModel(OpenApp(LibNetEncy))
        Dim props As SALibnetProps = Nothing
        Dim app As SAapplication = OpenLibNet(props)
        Dim name As String = "", ddid As String = "", type As String = "", style As String = Nothing
        Dim omit As New Collection

        app.GetDiagramNameForSymbolId(props, CStr(m.ProcessSymbol), name, ddid, type)
        Assert.Equal({m.ParentName, CStr(m.Parent), "1"}, {name, ddid, type})
        app.GetOmitDDIDs(props, CStr(m.ProcessSymbol), name, ddid, type, omit)
        ' The omit list starts at the symbol's own diagram, adds its child diagram, then climbs
        ' through Top to Root, the same order as in the non-LibNet lookup test.
        Assert.Equal({CStr(m.Parent), CStr(m.Child), CStr(m.Top), CStr(m.Root)}, ReportTests.Items(omit))
        ' In LibNet mode the report comes back as the path of an HTML file, not as the HTML text
        ' that the non-LibNet call returns.
        Dim htmlFile As String = app.ExecuteReportForIP(props, Nothing, Nothing, style, CStr(m.Parent))
        Assert.Equal("Stylesheets\diagrams.xsl", style)
        Assert.Contains("<td>" & m.ProcessName & "</td>", File.ReadAllText(htmlFile))
    End Sub

    <Fact>
    Public Sub LibNetAnswersComeAsFilesAndItsFaultsAsText()
        Dim m As ReportTests.Model = ReportTests.BuildModel(OpenApp(LibNetEncy))
        Dim props As SALibnetProps = Nothing
        Dim app As SAapplication = OpenLibNet(props)
        Dim query As String = "TABULAR 1 { SELECT Name WHERE ""Identity"" = " & m.Definition & " }"
        Dim bad As String = "TABULAR 1 { SELECT Name WHERE Colour = Red }"
        Dim sheet As String = Path.Combine(app.getStyleSheetFolder(), "Stylesheets", "Generic Definition.xsl")
        Dim result As String = Nothing, assembly As String = Nothing

        ' With a result argument, success is an empty message and result receives the path of the
        ' report file.
        Assert.Equal("", app.RunReport(props, query, result))
        Assert.Contains("Name=""" & m.DefinitionName & """", File.ReadAllText(result))
        Assert.Contains("Name=""" & m.DefinitionName & """", File.ReadAllText(app.RunReport(props, query)))
        ' The defines string SWGDDID|id puts the definition id in place of SWGDDID in the query,
        ' and the sheet renders the answer as HTML.
        Assert.Contains("<h1>" & m.DefinitionName & "</h1>", File.ReadAllText(app.RunReport(props, "TABULAR 1 { SELECT Name WHERE ""Identity"" = SWGDDID }", "SWGDDID|" & m.Definition, sheet)))
        Assert.Contains("<h1>" & m.ParentName & "</h1>", File.ReadAllText(app.GetAndProcessSVGForDiagram(props, CStr(m.Parent), assembly)))
        Assert.EndsWith("/SAXT Publisher/Templates/Enterprise Architecture.xml", assembly)

        ' Seeding result lets the test prove that a failing query returns its fault text and
        ' leaves the output argument as it was.
        result = "untouched"
        Assert.Contains("Colour", app.RunReport(props, bad, result))
        Assert.Equal("untouched", result)
        Assert.Contains("Colour", app.RunReport(props, bad))
        ' The largest Int32 value is used as an id the asserts expect to fail. The failure is
        ' wrapped under the diagram-detail code, and the report exception is kept as the inner
        ' one.
        Dim exc As SAException.SAWrapperException = Assert.Throws(Of SAException.SAWrapperException)(Function() app.GetAndProcessSVGForDiagram(props, "2147483647", assembly))
        Assert.Equal(SAapplication.Exceptions.ErrorrunningDiagramDetailreport, CType(exc.Code, SAapplication.Exceptions))
        Assert.IsType(Of SAException.SAReportException)(exc.InnerException)
    End Sub
End Class
