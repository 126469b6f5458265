' Licences: the licence server (SAKeca) before the modelling program runs, the modelling program's after.
Public Class LicenceTests

    <Fact>
    Public Sub EveryLicenceIsRefusedAndNoneIsKept()
        Dim app As SAapplication = NewApp()

        Assert.Equal(0L, app.lCheckOutSAXTLicense(True))
        Assert.Equal(0L, app.lCheckOutSAXTLicense(False))
        app.Initialise()
        ' a kept licence would be checked in at the licence server and answer 1
        Assert.Equal(0L, app.lCheckInSAXTLicense(True))
        Assert.Equal(0L, app.lCheckOutSAXTLicense(True))
        Assert.Equal(0L, app.lCheckOutVISIOLicense())
        Assert.Equal(0L, app.lCheckInVISIOLicense())
        Assert.Equal(0L, app.lCheckOutSAXTWSLicense())
        Assert.Equal(0L, app.lCheckInSAXTWSLicense())
    End Sub
End Class
