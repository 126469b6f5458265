' The example: the installer's part, then a session as the SAXT web front end runs one.
Module Program

    Sub Main()
        ' The installer's part: the modelling program registered in this folder, which holds the data files
        Dim clsid As String = "{6B1C3A52-0E0B-4B0C-9C55-5A2E2F0D7A01}"
        ' Registers the COM server the standard way: the ProgID's Clsid key holds the class id,
        ' and that class id's LocalServer32 key holds the path of the executable to start, here
        ' SA2001.exe in this program's folder. Writing under HKEY_CLASSES_ROOT needs administrator
        ' rights.
        Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\SA2001.Application\Clsid", "", clsid)
        Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\Clsid\" & clsid & "\LocalServer32", "", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SA2001.exe"))

        ' AppSettings gives Nothing when the SQLServer key is missing from the configuration file.
        Dim server As String = ConfigurationManager.AppSettings("SQLServer")
        Dim app As New SAapplication()
        ' Format "N" gives the GUID as 32 hex digits with no hyphens.
        app.Initialise(Guid.NewGuid().ToString("N"))
        app.GlobalSetupTemporaryFolder()
        Console.WriteLine("SAXT licence check-out: " & app.lCheckOutSAXTLicense(True))
        Dim auditId As String = app.GetEMAuditId(1, server, "ALICE")
        ' The audit id fetched for ALICE on this server is handed back here, together with the
        ' same user and server.
        Console.WriteLine("Open ElvatorEncy as ALICE (" & auditId & "): " & app.OpenEncyclopediaByArgs(1, server, "ElvatorEncy", "saxt", "Saxt!2026", False, "ALICE", auditId))

        Console.WriteLine("Definition: " & app.CreateDefinition(100, "Order handling"))
        Dim diagram As Long = app.CreateDiagram("Order process", 1)
        app.GetDiagramLockForItem(diagram)
        Console.WriteLine("Symbols: " & app.CreateSymbol(diagram, "Order handling", 10) & ", " & app.CreateSymbol(diagram, "In stock?", 11))
        Console.WriteLine(app.GetDiagramXML(diagram, True))

        Dim diagramName As String = "", diagramType As String = ""
        app.GetDiagramName(New SALibnetProps(), diagram.ToString(), diagramName, diagramType)
        Console.WriteLine("Report: diagram " & diagram & " is """ & diagramName & """ of type " & diagramType)
        app.ReleaseDiagramObject(diagram)
    End Sub

End Module
