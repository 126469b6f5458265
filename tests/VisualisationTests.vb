' Visualisation through the back end.
Public Class VisualisationTests

    ''' <summary>
    ''' Creates one type 100 definition per name and collects each as an SAObject with its id and
    ''' name, the input that Visualize takes.
    ''' </summary>
    Private Shared Function Objects(ByVal app As SAapplication, ParamArray names As String()) As Collection
        Dim result As New Collection
        For Each name As String In names
            result.Add(New SAObject With {.DDID = CInt(app.CreateDefinition(100, name)), .ObjName = name})
        Next
        Return result
    End Function

    <Fact>
    Public Sub VisualizeDrawsTheObjectsAndSavesWhereAsked()
        Dim app As SAapplication = OpenApp()
        Dim first As String = UniqueName("Seen"), second As String = UniqueName("Seen")
        Dim col As Collection = Objects(app, first, second)
        Dim folder As String = app.GlobalSetupTemporaryFolder()
        Dim names As String = "", opacities As String = "", timeProp As String = "", timeEnabled As String = ""
        ' The temporary path set here does not last: after Visualize it reads the save folder, as
        ' asserted below.
        app.SetXTTmpPath("elsewhere")
        app.SetXTSavePath(folder)
        app.SetSaveFileName("vis.svg")
        app.SetInterSave(True)
        app.SetTmpPropName("Status")
        app.SetTimeEnabled("1")

        ' Visualize returns 0 and fills the ByRef strings: names and opacities joined by
        ' semicolons in collection order, and the time property and flag echoed from the setters.
        Assert.Equal(0, app.Visualize(col, names, opacities, timeProp, timeEnabled))

        Assert.Equal(first & ";" & second, names)
        Assert.Equal("1;1", opacities)
        Assert.Equal({"Status", "1"}, {timeProp, timeEnabled})
        Assert.Equal(folder, app.GetXTTmpPath())
        ' Each object is drawn with the id DDID followed by its definition id, e.g. DDID42.
        Assert.Contains("id=""DDID" & CType(col(2), SAObject).DDID & """", app.GetSVGContent())
        Assert.Equal(app.GetSVGContent(), File.ReadAllText(folder & "vis.svg"))
    End Sub

    <Fact>
    Public Sub SavingWithoutATargetIsAnErrorUntilTheNextVisualize()
        Dim app As SAapplication = OpenApp()
        Dim name As String = UniqueName("Unsaved")
        Dim col As Collection = Objects(app, name)
        Dim names As String = "", opacities As String = "", timeProp As String = "", timeEnabled As String = ""
        app.SetInterSave(True)

        ' With intermediate saving on but no save path or file name set, Visualize still draws,
        ' returns 1 and leaves Srvr_Err at 1. A later Visualize without saving sets both back to
        ' 0.
        Assert.Equal(1, app.Visualize(col, names, opacities, timeProp, timeEnabled))
        Assert.Equal(1, app.Srvr_Err())
        Assert.Equal(name, names)
        Assert.Contains(name, app.GetSVGContent())

        app.SetInterSave(False)
        Assert.Equal(0, app.Visualize(col, names, opacities, timeProp, timeEnabled))
        Assert.Equal(0, app.Srvr_Err())
    End Sub
End Class
