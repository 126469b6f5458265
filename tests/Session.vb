' What the tests share: the installer's registry keys, and sessions as SAXT opens them.
Public Module Session
    Public ReadOnly Server As String = System.Configuration.ConfigurationManager.AppSettings("SQLServer")
    Public Const SqlEncyType As Long = 1
    Public Const PlainEncy As String = "ElvatorEncy"
    Public Const LibNetEncy As String = "ElvatorLibNet"
    Public Const DBUser As String = "saxt"
    Public Const DBPassword As String = "Saxt!2026"
    Private m_bInstalled As Boolean

    ' The installer's part: the modelling program registered in the output folder, which holds the data files
    Public Sub Install()
        If m_bInstalled Then Return
        Dim clsid As String = "{6B1C3A52-0E0B-4B0C-9C55-5A2E2F0D7A01}"
        Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\SA2001.Application\Clsid", "", clsid)
        Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\Clsid\" & clsid & "\LocalServer32", "", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SA2001.exe"))
        m_bInstalled = True
    End Sub

    Public Function NewApp() As SAapplication
        Install()
        Dim app As New SAapplication()
        app.Initialise(Guid.NewGuid().ToString("N"))
        app.GlobalSetupTemporaryFolder()
        Return app
    End Function

    ' A session with the modelling program open on the encyclopedia, after SAXT's (refused) licence call
    Public Function OpenApp(Optional ByVal encyName As String = PlainEncy) As SAapplication
        Dim app As SAapplication = NewApp()
        app.lCheckOutSAXTLicense(True)
        Assert.Equal(0L, app.OpenEncyclopediaByArgs(SqlEncyType, Server, encyName, DBUser, DBPassword, False, "ALICE", "7"))
        Return app
    End Function

    Public Function UniqueName(ByVal prefix As String) As String
        Return prefix & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' The wrapper's code of a failure
    Public Function Code(ByVal ex As SAException.SAWrapperException) As SAapplication.Exceptions
        Return CType(ex.Code, SAapplication.Exceptions)
    End Function

    ' The wrapper's code of the failure that the action must raise
    Public Function Refused(ByVal action As Action) As SAapplication.Exceptions
        Return Code(Assert.Throws(Of SAException.SAWrapperException)(action))
    End Function

    ' Data XML holding one property value
    Public Function Props(ByVal name As String, ByVal value As String) As String
        Return "<SAObject><SAProperty SAPrpName=""" & name & """ SAPrpValue=""" & value & """/></SAObject>"
    End Function
End Module
