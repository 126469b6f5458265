' Reports through the modelling program.
Public Class ReportTests

    ''' <summary>
    ''' The largest Int32 value, used in every test here as an id that the asserts expect to match
    ''' no item.
    ''' </summary>
    Private Const Missing As String = "2147483647"

    ' Four diagrams, each but the root expanded from a symbol of the one above: Root > Top > Parent > Child
    Friend Class Model
        ''' <summary>
        ''' Ids of the four diagrams, of the process symbol on Parent that expands into Child, and
        ''' of a standalone definition. The names are kept so that reports and drawings can be
        ''' searched for them.
        ''' </summary>
        Public Root, Top, Parent, Child, ProcessSymbol, Definition As Long
        Public ParentName, ChildName, ProcessName, DefinitionName As String
    End Class

    ''' <summary>
    ''' Creates the four diagrams, locks the three that receive symbols, then links a new symbol on
    ''' each one to the diagram below it as its child diagram. LibNetReportTests calls this too,
    ''' with a session on the LibNet encyclopedia.
    ''' </summary>
    Friend Shared Function BuildModel(ByVal app As SAapplication) As Model
        Dim m As New Model With {.ParentName = UniqueName("Parent"), .ChildName = UniqueName("Child"), .ProcessName = UniqueName("Process"), .DefinitionName = UniqueName("Owner")}
        m.Root = app.CreateDiagram(UniqueName("Root"), 1)
        m.Top = app.CreateDiagram(UniqueName("Top"), 1)
        m.Parent = app.CreateDiagram(m.ParentName, 1)
        ' Child alone gets type 2, which GetDiagramName later reports back as the type string "2".
        m.Child = app.CreateDiagram(m.ChildName, 2)
        For Each diagram As Long In {m.Root, m.Top, m.Parent}
            ' Symbols are placed only on Root, Top and Parent, and each of these is locked first.
            ' Child receives no symbols and stays unlocked.
            app.GetDiagramLockForItem(diagram)
        Next
        ' CreateSymbol's id is narrowed with CInt for CreateChildDiagram. The Overview symbol on
        ' Root expands into Top, and the Summary symbol on Top into Parent.
        app.CreateChildDiagram(5, CInt(app.CreateSymbol(m.Root, UniqueName("Overview"), 11)), CInt(m.Top))
        app.CreateChildDiagram(5, CInt(app.CreateSymbol(m.Top, UniqueName("Summary"), 11)), CInt(m.Parent))
        m.ProcessSymbol = app.CreateSymbol(m.Parent, m.ProcessName, 10)
        ' Every symbol lookup starts from this link: the symbol's own diagram is Parent and its
        ' child diagram is Child.
        app.CreateChildDiagram(5, CInt(m.ProcessSymbol), CInt(m.Child))
        m.Definition = app.CreateDefinition(100, m.DefinitionName)
        Return m
    End Function

    ''' <summary>
    ''' Flattens a VB Collection into strings in enumeration order, so that one assertion can
    ''' compare it with an expected array.
    ''' </summary>
    Friend Shared Function Items(ByVal col As Collection) As String()
        Dim result As New List(Of String)
        For Each item As Object In col
            result.Add(CStr(item))
        Next
        Return result.ToArray()
    End Function

    <Fact>
    Public Sub DefaultReportOfADiagramListsItsSymbols()
        Dim app As SAapplication = OpenApp()
        Dim m As Model = BuildModel(app)
        Dim style As String = Nothing

        ' An empty props object takes the non-LibNet path, where the HTML comes back as text. With
        ' Nothing for report file and name, the default diagram report runs and hands back its
        ' stylesheet through the ByRef style.
        Dim html As String = app.ExecuteReportForIP(New SALibnetProps(), Nothing, Nothing, style, CStr(m.Parent))

        Assert.Equal("Stylesheets\diagrams.xsl", style)
        Assert.Contains("<h1>" & m.ParentName & "</h1>", html)
        Assert.Contains("<td>" & m.ProcessName & "</td>", html)
    End Sub

    <Fact>
    Public Sub ReportForIPTakesTheGivenReportElseTheCurrentTemplatesByTypeThenClassElseAFallback()
        Dim app As SAapplication = OpenApp()
        Dim m As Model = BuildModel(app)
        Dim props As New SALibnetProps()
        Dim style As String = "Stylesheets\Generic Definition.xsl"
        Dim template As String = Guid.NewGuid().ToString("N") & ".xml"
        ' A fresh GUID file name keeps this template apart from the shipped one. The Finally below
        ' deletes it whatever the assertions do.
        Dim templatePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SAXT Publisher", "Templates", template)

        ' A report named explicitly runs with the given stylesheet before any custom template is
        ' current.
        Assert.Contains("Class 1, type 1, id " & m.Parent, app.ExecuteReportForIP(props, "Generic Reports", "Diagram Detail", style, CStr(m.Parent)))
        ' The template has a type entry for class 1 type 1 and a class entry for class 3. Each
        ' entry names a report and a stylesheet.
        File.WriteAllText(templatePath, "<Assembly><DefaultType><SAEntity SAClass='1' SAType='1' ChildReportFile='Generic Reports' ChildReportName='Diagram Detail' StyleSheet='Stylesheets\Generic Definition.xsl' /></DefaultType>" &
                          "<DefaultClass><SAEntity SAClass='3' ChildReportFile='Generic Reports' ChildReportName='Definition Report' StyleSheet='Stylesheets\diagrams.xsl' /></DefaultClass></Assembly>")
        Try
            app.SetIPTemplate(template)
            style = Nothing
            ' With no report given, the diagram, class 1 type 1, matches the DefaultType entry,
            ' and style is set from that entry.
            Assert.Contains("Class 1, type 1, id " & m.Parent, app.ExecuteReportForIP(props, Nothing, Nothing, style, CStr(m.Parent)))
            Assert.Equal("Stylesheets\Generic Definition.xsl", style)
            style = ""
            ' Empty strings act like Nothing. The definition is class 3 type 100 and has no type
            ' entry, so it takes the class 3 entry and its diagrams stylesheet.
            Dim html As String = app.ExecuteReportForIP(props, "", "", style, CStr(m.Definition))
            Assert.Contains("<h1>" & m.DefinitionName & "</h1>", html)
            Assert.Contains("<th>Symbol</th>", html)
            Assert.Equal("Stylesheets\diagrams.xsl", style)
            style = Nothing
            ' Child is type 2, so it matches neither the type 1 entry nor the class 3 entry and
            ' takes the fallback report, which the asserts show also yields the diagrams
            ' stylesheet.
            html = app.ExecuteReportForIP(props, Nothing, Nothing, style, CStr(m.Child))
            Assert.Contains("<h1>" & m.ChildName & "</h1>", html)
            Assert.Contains("<th>Symbol</th>", html)
            Assert.Equal("Stylesheets\diagrams.xsl", style)
        Finally
            File.Delete(templatePath)
        End Try
    End Sub

    <Fact>
    Public Sub RunReportOverloadsAnswerTheReportAndApplyDefines()
        Dim app As SAapplication = OpenApp()
        Dim m As Model = BuildModel(app)
        Dim props As New SALibnetProps()
        Dim query As String = "TABULAR 1 { SELECT Name WHERE ""Identity"" = " & m.Definition & " }"
        Dim defined As String = "TABULAR 1 { SELECT Name WHERE ""Identity"" = SWGDDID }"
        Dim sheet As String = Path.Combine(app.getStyleSheetFolder(), "Stylesheets", "Generic Definition.xsl")
        Dim result As String = Nothing, again As String = Nothing

        ' This overload returns a numeric code, 0 on success, and fills result with the report
        ' XML. The props overloads return an empty message or the XML itself.
        Assert.Equal(0L, app.RunReport(query, result))
        Assert.Contains("Name=""" & m.DefinitionName & """ Type=""100"" Class=""3""", result)
        Assert.Equal("", app.RunReport(props, query, again))
        Assert.Equal(result, again)
        Assert.Equal(result, app.RunReport(props, query))
        ' SWGDDID in the query is replaced by the id after the pipe in the defines string, and the
        ' sheet turns the XML into HTML.
        Dim html As String = app.RunReport(defined, "SWGDDID|" & m.Definition, sheet)
        Assert.Contains("<h1>" & m.DefinitionName & "</h1>", html)
        Assert.Equal(html, app.RunReport(props, defined, "SWGDDID|" & m.Definition, sheet))
    End Sub

    <Fact>
    Public Sub ReportFaultsComeBackAsCodeMessageEmptyTextOrException()
        Dim app As SAapplication = OpenApp()
        Dim props As New SALibnetProps()
        Dim bad As String = "TABULAR 1 { SELECT Name WHERE Colour = Red }"
        Dim sheet As String = "Stylesheets\Generic Definition.xsl"
        Dim result As String = "untouched", assembly As String = Nothing

        ' Each overload reports the same bad query in its own way. The plain one returns the
        ' invalid-data code. The result overload returns a message and leaves the output
        ' untouched. The overloads without an output argument throw a wrapper exception carrying
        ' Errorrunningreport.
        Assert.Equal(CLng(SA2001.IMFERRORCODE.IMFERR_INVALIDDATA), app.RunReport(bad, result))
        Assert.Contains("Colour", app.RunReport(props, bad, result))
        Assert.Equal("untouched", result)
        Assert.Equal(SAapplication.Exceptions.Errorrunningreport, Code(Assert.Throws(Of SAException.SAWrapperException)(Function() app.RunReport(props, bad))))
        Assert.Equal(SAapplication.Exceptions.Errorrunningreport, Code(Assert.Throws(Of SAException.SAWrapperException)(Function() app.RunReport(bad, "", sheet))))
        ' An explicit report on an unknown id gives empty text rather than an exception, unlike
        ' the SVG calls below.
        Assert.Equal("", app.ExecuteReportForIP(props, "Generic Reports", "Diagram Detail", sheet, Missing))
        Assert.Equal(SAapplication.Exceptions.Errorinreport, Code(Assert.Throws(Of SAException.SAWrapperException)(Function() app.RunReportServeSVG(Missing))))
        Assert.Equal(SAapplication.Exceptions.ErrorrunningDiagramDetailreport, Code(Assert.Throws(Of SAException.SAWrapperException)(Function() app.GetAndProcessSVGForDiagram(props, Missing, assembly))))
    End Sub

    <Fact>
    Public Sub ServedSVGIsTheDiagramsDrawingAndNothingForADefinition()
        Dim app As SAapplication = OpenApp()
        Dim m As Model = BuildModel(app)

        ' The served SVG is the drawing itself and carries the diagram's name and its symbols'
        ' names. A definition id has no drawing and gives an empty string.
        Dim svg As String = app.RunReportServeSVG(CStr(m.Parent))

        Assert.StartsWith("<svg", svg)
        Assert.Contains(m.ParentName, svg)
        Assert.Contains(m.ProcessName, svg)
        Assert.Equal("", app.RunReportServeSVG(CStr(m.Definition)))
    End Sub

    <Fact>
    Public Sub ProcessedSVGLinksSessionCopiesOfImagesOnlyWhenTheImageFolderExists()
        Dim app As SAapplication = OpenApp()
        Dim m As Model = BuildModel(app)
        Dim session As String = Guid.NewGuid().ToString("N")
        Dim ipFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IP")
        Dim assembly As String = Nothing
        ' Re-initialising with a known session id lets the test predict the prefix of the image
        ' copies.
        app.Initialise(session)
        ' Removing the IP folder first shows the behaviour without an image folder, where links
        ' point at the plain image name.
        If Directory.Exists(ipFolder) Then Directory.Delete(ipFolder, True)

        Dim svg As String = app.GetAndProcessSVGForDiagram(New SALibnetProps(), CStr(m.Parent), assembly)

        Assert.EndsWith("/SAXT Publisher/Templates/Enterprise Architecture.xml", assembly)
        ' The processed SVG carries the diagram name as its title and the current template's path
        ' as its description.
        Assert.Contains("<title>" & m.ParentName & "</title><desc>" & assembly & "</desc>", svg)
        Assert.Contains("xlink:href=""Process.jpg""", svg)

        ' Once IP/TempImage exists, each image is copied there with the session id as a prefix,
        ' and its link is rewritten to that copy.
        Directory.CreateDirectory(Path.Combine(ipFolder, "TempImage"))
        Try
            svg = app.GetAndProcessSVGForDiagram(New SALibnetProps(), CStr(m.Parent), assembly)
            Assert.Contains("xlink:href=""TempImage/" & session & "_Process.jpg""", svg)
            Assert.True(File.Exists(Path.Combine(ipFolder, "TempImage", session & "_Process.jpg")))
        Finally
            Directory.Delete(ipFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub NameLookupsFollowContainsAndExpandsToUpToTheRoot()
        Dim app As SAapplication = OpenApp()
        Dim m As Model = BuildModel(app)
        Dim props As New SALibnetProps()
        Dim name As String = "", type As String = "", ddid As String = ""
        Dim children As New Collection, parents As New Collection, omit As New Collection

        app.GetDiagramName(props, CStr(m.Child), name, type)
        Assert.Equal({m.ChildName, "2"}, {name, type})
        app.GetDefinitionName(props, CStr(m.Definition), name, type)
        Assert.Equal({m.DefinitionName, "100"}, {name, type})
        app.GetDiagramNameForSymbolId(props, CStr(m.ProcessSymbol), name, ddid, type)
        Assert.Equal({m.ParentName, CStr(m.Parent), "1"}, {name, ddid, type})
        app.GetChildDiagramsDDIDForSymbolId(props, CStr(m.ProcessSymbol), children)
        Assert.Equal({CStr(m.Child)}, Items(children))
        ' For Parent the ancestors come back top-down, ending at the diagram itself and leaving
        ' out Root: Top, then Parent.
        app.GetGreatParents(props, CStr(m.Parent), parents)
        Assert.Equal({CStr(m.Top), CStr(m.Parent)}, Items(parents))
        ' The omit list starts at the symbol's diagram, adds its child diagram, then climbs to Top
        ' and Root.
        app.GetOmitDDIDs(props, CStr(m.ProcessSymbol), name, ddid, type, omit)
        Assert.Equal({CStr(m.Parent), CStr(m.Child), CStr(m.Top), CStr(m.Root)}, Items(omit))
    End Sub
End Class
