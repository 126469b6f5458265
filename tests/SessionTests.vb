' Session set-up, templates, small utilities.
Public Class SessionTests

    ''' <summary>
    ''' The shipped templates sit under the output folder, and template names given to the wrapper
    ''' resolve only inside it.
    ''' </summary>
    Private Shared ReadOnly TemplateFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SAXT Publisher", "Templates")

    <Fact>
    Public Sub SessionCopiesDefaultTemplateIntoTempFolderFromSettings()
        Dim app As SAapplication = NewApp()
        Dim folder As String = app.GlobalSetupTemporaryFolder()

        ' The temporary folder comes from the test settings and ends in a separator, so the
        ' assertions below append file names to it directly.
        Assert.StartsWith("/tmp/sawrapper-tests/{", folder)
        Assert.EndsWith(Path.DirectorySeparatorChar, folder)
        Assert.Equal("Enterprise Architecture.xml", app.GetIPTemplate())
        ' A new session copies the current template to assembly_tmp.xml and writes its name to
        ' current.txt.
        Assert.Equal(File.ReadAllText(Path.Combine(TemplateFolder, "Enterprise Architecture.xml")), File.ReadAllText(folder & "assembly_tmp.xml"))
        Assert.Equal("Enterprise Architecture.xml", File.ReadAllText(folder & "current.txt").Trim())
    End Sub

    <Fact>
    Public Sub TemplatesAreListedAndReadFromTheTemplateFolderOnly()
        Dim app As SAapplication = NewApp()

        Assert.Equal("<templates><template name=""Enterprise Architecture.xml"" current=""Y"" /></templates>", app.GetIPTemplates())
        Assert.StartsWith("<Assembly", app.GetTemplateXML("Enterprise Architecture.xml"))
        ' Names that climb out of the template folder with .. are refused with ArgumentException.
        ' A refused SetIPTemplate leaves the current template unchanged, as the last assertion
        ' shows.
        Assert.Throws(Of ArgumentException)(Function() app.GetTemplateXML("../../Template_SAXT.xml"))
        Assert.Throws(Of ArgumentException)(Sub() app.SetIPTemplate("../Stylesheets/diagrams.xsl"))
        Assert.Equal("Enterprise Architecture.xml", app.GetIPTemplate())
    End Sub

    <Fact>
    Public Sub XMLEncodeAndAssemblyInfo()
        Dim info As New SAWrapper.SAXT.AssemblyInfo()

        Assert.Equal("&lt;a b=&quot;1 &amp; 2&quot;&gt;", NewApp().XMLEncode("<a b=""1 & 2"">"))
        Assert.Equal("SAWrapper", info.Title)
        Assert.Equal("SAWrapper", info.Product)
        Assert.Contains("SAWrapper developers", info.Copyright)
    End Sub
End Class
