' Files and diagram files.
Public Class FileTests

    <Fact>
    Public Sub SavedFileComesBackAndFeedsTheUpdatersCognosServer()
        Dim app As SAapplication = OpenApp()
        ' GetTempFileName creates both files empty, so the copy path exists before GetFile runs,
        ' and only the equal-content assertion proves that GetFile wrote the saved XML into it.
        Dim source As String = Path.GetTempFileName(), copy As String = Path.GetTempFileName()
        File.WriteAllText(source, "<CognosConfigRoot><ServerName>cognos-saved</ServerName><PortNumber>9500</PortNumber></CognosConfigRoot>")

        Assert.True(app.SaveFile(source, "CognosServerInfo"))
        Assert.True(app.GetFile(copy, "CognosServerInfo"))
        Assert.Equal(File.ReadAllText(source), File.ReadAllText(copy))
        Assert.Equal("http://cognos-saved:9500", app.CheckCognosServer(SqlEncyType, Server, PlainEncy, False))

        ' A missing source fails the save, which has dropped the old file first: nothing to read, no server
        Assert.False(app.SaveFile(source & ".missing", "CognosServerInfo"))
        Assert.False(app.GetFile(copy, "CognosServerInfo"))
        Assert.Equal("", app.CheckCognosServer(SqlEncyType, Server, PlainEncy, False))
    End Sub

    <Fact>
    Public Sub CheckOutAndCheckInEachWorkOnlyOnceInTurn()
        Dim app As SAapplication = OpenApp()
        ' A new diagram starts checked in, so check-in fails first.
        Dim diagram As Long = app.CreateDiagram(UniqueName("Checked"), 1)

        Assert.False(app.CheckIn(diagram))
        Assert.True(app.CheckOut(diagram, "HOST", ""))
        ' Each call succeeds only when it flips the state, so repeating a check-out or a check-in
        ' in the same state fails until the other call has run.
        Assert.False(app.CheckOut(diagram, "HOST", ""))
        Assert.True(app.CheckIn(diagram))
        Assert.False(app.CheckIn(diagram))
        Assert.True(app.CheckOut(diagram, "HOST", ""))
    End Sub

    <Fact>
    Public Sub DiagramFilesAreMadeForDiagramsOnly()
        Dim app As SAapplication = OpenApp()
        Dim name As String = UniqueName("Drawn")
        Dim diagram As Long = app.CreateDiagram(name, 1)
        Dim definition As Long = app.CreateDefinition(100, UniqueName("Not drawn"))
        Dim svg As String = Path.Combine(app.GlobalSetupTemporaryFolder(), "diagram.svg")

        ' The DGX name is D plus the id zero-padded to eight digits, e.g. id 42 gives
        ' D00000042.DGX. A definition id gives an empty name instead.
        Assert.Equal(String.Format("D{0:D8}.DGX", diagram), app.GetDGXFileName(diagram))
        Assert.True(app.GetSVGForDiagram(diagram, svg))
        Assert.Contains(name, File.ReadAllText(svg))

        Assert.Equal("", app.GetDGXFileName(definition))
        ' A distinct target name lets the next assertion show that a failed export leaves no file,
        ' without the diagram's earlier SVG getting in the way.
        Assert.False(app.GetSVGForDiagram(definition, svg & "2"))
        Assert.False(File.Exists(svg & "2"))
    End Sub
End Class
