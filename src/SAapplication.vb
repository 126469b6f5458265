Option Strict Off
Option Explicit On 

Imports System.IO
Imports System.Configuration
Imports System.Xml
Imports SA2001
Imports SAException
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports PartVisBackEnd
Imports System.Drawing.Imaging
Imports System.Collections.Generic
Imports System.Data.Common

''' <summary>Summary description for SAapplication.</summary>
Partial Public Class SAapplication
    ' Instance of SA2001 exposed by the encyclopedia
    Private SAApp As Lexus
    ''' <summary>
    ''' Definition wrappers locked through GetObject, keyed "_" plus the ddid. GetObject scans it by
    ''' ddId, and ReleaseObject and ReleaseDefinition remove entries by that key. StartSA replaces
    ''' it with a new collection, so starting SA again drops every tracked wrapper.
    ''' </summary>
    Private SAObjects As Collection
    ''' <summary>
    ''' Created in StartSA around the current SAApp. Most pass-through methods below call it, so
    ''' they need SA to have been started first.
    ''' </summary>
    Private SAEncy As SAEncyObject
    Private oSAObject As Global.SAWrapper.SAObject
    ''' <summary>
    ''' Diagram wrappers created by GetDiagramObject, keyed by the ddid as text. Unlike SAObjects,
    ''' every diagram wrapper created is cached, locked or not, until ReleaseDiagramObject removes
    ''' it.
    ''' </summary>
    Private SADiagObjects As Collection
    ''' <summary>
    ''' Database kinds passed in as lEncyType. The connection code and every query below branch on
    ''' these two values.
    ''' </summary>
    Private Const LNG_ENCYTYPESQL As Long = 1
    Private Const LNG_ENCYTYPEORACLE As Long = 2
    ''' <summary>
    ''' Connection-string keywords. SetupConnectionCommonNoProvider joins them to their values with
    ''' semicolons, e.g. User ID=an;Password=pw;Data Source=SRV.
    ''' </summary>
    Private Const STR_SERVERTAG As String = "Data Source="
    Private Const STR_ENCYTAG As String = "Initial Catalog="
    Private Const STR_USERTAG As String = "User ID="
    Private Const STR_PASSWORDTAG As String = "Password="
    Private Const STR_PROVIDERTAG As String = "Provider="
    ''' <summary>
    ''' Provider names are put in front only by SetupConnectionCommon, for the OLE DB strings handed
    ''' to SA. The ADO.NET connections in this class use the form without a provider.
    ''' </summary>
    Private Const STR_PROVIDERSQL As String = "SQLOLEDB.1"
    Private Const STR_PROVIDERORACLE As String = "OraOLEDB.Oracle.1"
    ''' <summary>
    ''' Windows-authentication pair for each database kind: Oracle gets OSAuthent=1; and SQL Server
    ''' gets Integrated Security=SSPI;. They are chosen when no DB user is configured.
    ''' </summary>
    Private Const STR_SECURITYWINORACLETAG As String = "OSAuthent="
    Private Const STR_SECURITYWINORACLE As String = "1"
    Private Const STR_SECURITYWINSQLTAG As String = "Integrated Security="
    Private Const STR_SECURITYWINSQL As String = "SSPI"
    Private Const STR_SAIWP_FOLDER As String = "SAXT Publisher"
    ''' <summary>
    ''' Names of the connectionStrings entries that hold the DB user and password. Under
    ''' CalledFromSaxt they come from the application configuration; under CalledFromVisio they come
    ''' from SAService.exe.config, below the SAServer remoting application.
    ''' </summary>
    Private Const STR_CONFIG_DBUSER As String = "DBUser"
    Private Const STR_CONFIG_DBPASSWORD As String = "DBPassword"
    Private Const STR_CONFIGURATION As String = "configuration"
    Private Const STR_REMOTING As String = "system.runtime.remoting"
    Private Const STR_APPLICATION As String = "application"
    Private Const STR_CONNECTIONSTRING As String = "connectionStrings"
    Private Const STR_ADD As String = "add"
    Private Const STR_NAME As String = "name"
    Private Const STR_VISIO_CONFIG As String = "SAService.exe.config"
    Private Const STR_VISIO_SERVER As String = "SAServer"
    ''' <summary>
    ''' Lowest SAPROPERTIES SCHEMAVERSION for which CheckSchemaVersion returns True. For example, 9
    ''' fails while 10 and 12 pass.
    ''' </summary>
    Private Const SCHEMAVERSION As Integer = 10
    Private Const IMFERR_DEFNOACCESS As Integer = &H80041101     ' defn protected - no access allowed
    ''' <summary>
    ''' COM error code used for the inner COMException when GetObject or GetDiagramLockForItem
    ''' refuses an object that is already in a lock collection.
    ''' </summary>
    Private Const SAERR_OBJECTISLOCKED As Integer = -2147213299
    Private Const EDITCLASS_SACPropertyOneOfBase As Integer = 1
    Private Const EDITCLASS_SACPropertyOneOfReadOnlyBase As Integer = 2
    ''' <summary>
    ''' Setting keys read by the parameterless constructor. A missing key leaves the field at its
    ''' default.
    ''' </summary>
    Private Const CONFIG_APP_LOGGING As String = "AppLogging"
    Private Const CONFIG_APP_LOG_FOLDER As String = "LogFolder"
    Private Const CONFIG_APP_FILE_CACHE As String = "FileCaching"
    Private Const CONFIG_APP_DEBUG As String = "Debug"
    ''' <summary>
    ''' Passed together with the key below to get_ReadSetting. The result names the catalog database
    ''' that the GetEM* methods and SetEMUserEncyXML connect to.
    ''' </summary>
    Private Const DefaultCatalogName As String = "ElvatorEnterpriseCatalog"
    Private Const DefaultCatalogNameIni As String = "ElvatorEnterpriseCatalogName"

    ''' <summary>
    ''' SA class numbers. They are compared with SAClass arguments and with the Class attribute read
    ''' from report XML; Delete, ChoicesButton and GetDefaultReportForItem branch on them.
    ''' </summary>
    Private Const CLASS_DIAGRAM As Integer = 1
    Private Const CLASS_SYMBOL As Integer = 2
    Private Const CLASS_DEFINITION As Integer = 3
    ''' <summary>
    ''' File name of the active template, without a folder. It is set through IPTemplate and joined
    ''' to m_strTemplateFolder whenever a full path is needed.
    ''' </summary>
    Private m_strCurrentTemplateFile As String
    ''' <summary>
    ''' Per-session folder named by a braced guid, stored with a trailing separator.
    ''' SetupTemporaryFolder creates it and ClearTemporaryFolder deletes it; report output,
    ''' assembly_tmp.xml and the UDL file are written here.
    ''' </summary>
    Private m_strTempOutputFolder As String
    ''' <summary>
    ''' The parameterless constructor builds these from the SA2001 install path. With the
    ''' enumCalledFrom constructor they stay Nothing.
    ''' </summary>
    Private m_strReportFolder As String
    Private m_strStylesheetFolder As String
    Private m_strTemplateFolder As String

    ''' <summary>
    ''' Relative folders appended to the SA2001 install path. That path ends in a separator, so
    ''' C:\SA\ gives C:\SA\SAXT Publisher/Reports/.
    ''' </summary>
    Private Const STR_DEFAULT_REPORT_FOLDER As String = "SAXT Publisher/Reports/"
    Private Const STR_DEFAULT_STYLESHEET_FOLDER As String = "SAXT Publisher/"
    Private Const STR_DEFAULT_TEMPLATE_FOLDER As String = "SAXT Publisher/Templates/"
    ''' <summary>
    ''' Stylesheet that GetAndProcessSVGForDiagram loads from the application base directory.
    ''' </summary>
    Private Const STR_RENDER_SVG_NAME As String = "rendersvg v5.xsl"
    Private Const STR_DEFAULT_TEMPLATE_FILE As String = "Enterprise Architecture.xml"
    Private Const GID_CMDWSENABLE As Integer = 7781
    Private Const WSID_XT_ENCY_ROOT As Integer = 1
    ''' <summary>
    ''' Folder under the application base directory that holds session-prefixed image copies.
    ''' ClearTemporaryFolder removes the copies whose names contain the session id.
    ''' </summary>
    Private Const STR_TEMPIMAGE_FOLDER As String = "IP/TempImage"
    Private Const STR_WILDCARD As String = "*"
    ''' <summary>
    ''' Which caller this instance serves. CalledFromSaxt turns on the TempFolder setting, the
    ''' default template, config-file credentials, image copying and the SAXT XML reshaping.
    ''' CalledFromVisio reads credentials from SAService.exe.config instead.
    ''' </summary>
    Private m_enumInvocation As InvocationCall
    ''' <summary>
    ''' Read/write mode remembered by lCheckOutSAXTLicense. OpenEncyclopediaByArgs and
    ''' CheckCognosServer branch on it.
    ''' </summary>
    Private m_bUpdater As Boolean
    ''' <summary>
    ''' True only while a license taken through the tl_ path (before SAApp exists) is held.
    ''' lCheckInSAXTLicense uses it to decide to return the license the same way.
    ''' </summary>
    Private m_bLicenseCheckedOut As Boolean = False

    ''' <summary>
    ''' Codes carried by SAWrapperException. Most catch blocks wrap the original exception with one
    ''' of these, so the code shows which step failed and InnerException holds the cause.
    ''' </summary>
    Public Enum Exceptions
        UnableToCreateTempFolder = 0
        ErrorStartingSA2001 = 1
        SA2001failedtoinitialize = 2
        Errorduringshutdownofsa2001 = 3
        ErrorOpeningCatalog = 4
        Errorsavingtempudlfile = 5
        ErrorOpeningEncyclopedia = 6
        Errorrunningreport = 7
        Errorgettingreportoutputfile = 8
        Errorinreport = 9
        Errorgettingsvgfile = 10
        Errorgettingsvgreportfile = 11
        ErrorrunningSVGtransform = 12
        ErrorsettingupSVGtransform = 13
        ErrorrunningDiagramDetailreport = 14
        Errorcreatingdefinition = 15
        Failedtoopenobjectpossiblybecauseitislocked = 16
        Failedtofindobjectinlockedobjectcollection = 17
        Failedtoopenobject = 18
        Definitionisalreadylocked = 19
        Definitionischeckedoutorfrozen = 20
        Errorcreatingdiagram = 21
        Diagramischeckedoutorfrozen = 22
        Failedtogetdiagramobject = 23
        Failedtogetdefinitionobject = 24
        Diagramisalreadylocked = 25
        ErrorReadingConfigFile = 26
        DiagramPropertiesLocked = 26
        FailedtoDeleteObject = 27
        FailedtoDeleteObjectckedoutorfrozen = 28
        ErrorOpeningWorkspaceEnabledEncyclopedia = 29

    End Enum
    'Defines the type of edit - based on the edit session.h header file in SA Server ...
    Public Enum EditFlags
        ''' <summary>
        ''' Single-bit values meant to be combined with Or. For example, a read-only list field is
        ''' EDITFLAG_RDONLY Or EDITFLAG_LIST = 1 + 2 = 3, and the highest value,
        ''' EDITFLAG_ASPARMGRID, is 1 &lt;&lt; 15 = 32768.
        ''' </summary>
        EDITFLAG_NONE = 0        '' field has nothing special about it
        EDITFLAG_RDONLY = 1 << 0        '' field is read only (generated values)
        EDITFLAG_LIST = 1 << 1        '' field is a List (drop list in dialog box)
        EDITFLAG_LISTONLY = 1 << 2        '' field is a Listonly (edit in dialog box but add to list ok)
        EDITFLAG_DEFAULT = 1 << 3        '' field has the default value for this property
        EDITFLAG_HELPSTR = 1 << 4        '' field has a help string for this property
        EDITFLAG_INVISIBLE = 1 << 5        '' field shows up in some displays but not others. For example, invisible properties are not shown in variable boxes.
        EDITFLAG_LABELSTR = 1 << 6        '' field is shown by alternative label if label property exists.
        EDITFLAG_JUMPLIST = 1 << 7        '' field is a listbox which supports a right click "go to diagraam" function on list items. For example, Types lists.
        EDITFLAG_ASGRID = 1 << 8        '' field is asked for if DIA items are read only
        EDITFLAG_LISTRUNTIME = 1 << 9        '' field is a Listonly (edit in dialog box but add to list ok)
        EDITFLAG_REQUIRED = 1 << 10        '' field is mandatory to be filled in by enterprise-user.
        EDITFLAG_INITIALUSER = 1 << 11        '' field is initial enterprise user
        EDITFLAG_AUTOCREATE = 1 << 12        '' field is auto create token
        EDITFLAG_ASCOMBO = 1 << 13        '' field is asked for if DIA prop is for editsession in combo
        EDITFLAG_ASCSVGRID = 1 << 14        '' field is for DIA prop involed CS VGRID.
        EDITFLAG_ASPARMGRID = 1 << 15        '' field is for DIA prop involed CS VGRID.
    End Enum

    ''' <summary>
    ''' Set by Initialise(sSessionID). It names the holder in tl_ license calls and prefixes image
    ''' copies in IP/TempImage, so it must be set before either of those paths runs.
    ''' </summary>
    Private m_sSessionId As String
    ''' <summary>
    ''' Cache filled by GetSA2001ExePath on its first successful registry read.
    ''' </summary>
    Private m_SA2001ExePath As String
    ''' <summary>
    ''' Set by bIsLibnetEncy from OPTIMIZEDXTREADERENABLED and read back through isSalibnet.
    ''' </summary>
    Private m_IsSalibnet As Boolean
    ''' <summary>
    ''' Last provider-less connection string built by SetupConnectionCommonNoProvider. Every
    ''' SAReportRunner receives it as StrConn_access, so it reflects whichever database call ran
    ''' most recently.
    ''' </summary>
    Private m_ConnString As String
    ''' <summary>
    ''' Set by bIsWorkSpaceEncy and read back through isWSEnabled.
    ''' </summary>
    Private m_IsWSEnabled As Boolean
    ''' <summary>
    ''' Remembered class, type and answer for the most recent delete, edit and create checks.
    ''' OpenEncyclopediaByArgs zeroes all nine after each open, so nothing from an earlier
    ''' encyclopedia carries over.
    ''' </summary>
    Private m_lngLastClassThatCanBeDeleted As Long
    Private m_lngLastTypeThatCanBeDeleted As Long
    Private m_lngLastCanBeDeletedResult As Boolean
    Private m_lngLastClassThatCanBeEdited As Long
    Private m_lngLastTypeThatCanBeEdited As Long
    Private m_lngLastCanBeEditedResult As Boolean
    Private m_lngLastClassThatCanBeNewed As Long
    Private m_lngLastTypeThatCanBeNewed As Long
    Private m_lngLastCanBeNewedResult As Boolean

    ''' <summary>
    ''' Settings read by the parameterless constructor. When non-empty, the log folder and cache
    ''' path always end in a backslash. All four values are handed to each SAReportRunner.
    ''' </summary>
    Private m_bAppLogging As Boolean
    Private m_sLog_Folder As String
    Private m_bDebug As Boolean
    Private m_sFileCache As String

    ' Write entries to Event Log ....

    Public Sub WriteEventLogInfo(ByVal sText As String)
        ' Nothing is written unless AppLogging was read as True. Each call builds a new EventLog
        ' with the Application source.
        If m_bAppLogging Then
            Dim elogobj As System.Diagnostics.EventLog
            elogobj = New System.Diagnostics.EventLog
            elogobj.Source = "Application"
            elogobj.WriteEntry(sText, EventLogEntryType.Information)
        End If
    End Sub

    ''' <summary>
    ''' Same as WriteEventLogInfo but with entry type Error. SetupConnectionCommonNoProvider uses it
    ''' before rethrowing a configuration read failure.
    ''' </summary>
    Public Sub WriteEventLogError(ByVal sText As String)
        If m_bAppLogging Then
            Dim elogobj As System.Diagnostics.EventLog
            elogobj = New System.Diagnostics.EventLog
            elogobj.Source = "Application"
            elogobj.WriteEntry(sText, EventLogEntryType.Error)
        End If
    End Sub

    ''' <summary>
    ''' Deletes this session's temp output folder with everything in it. Under CalledFromSaxt it
    ''' also deletes the image copies in IP/TempImage whose names contain m_sSessionId.
    ''' OpenEncyclopediaByArgs calls it before making a new folder, so reopening leaves no stale
    ''' output behind.
    ''' </summary>
    Private Sub ClearTemporaryFolder()
        Dim tempFile As String
        ' Before the first SetupTemporaryFolder there is no folder, and this early exit also skips
        ' the image cleanup below.
        If m_strTempOutputFolder Is Nothing Then
            Exit Sub
        End If

        If Not m_strTempOutputFolder = String.Empty Then
            If System.IO.Directory.Exists(m_strTempOutputFolder) Then
                ' Recursive delete is needed because the folder holds report files; without it
                ' Delete fails on a non-empty folder.
                System.IO.Directory.Delete(m_strTempOutputFolder, True)
            End If
        End If

        If m_enumInvocation = InvocationCall.CalledFromSaxt Then
            tempFile = ""
            'here before deleting check the files are exists in Temp folder then delete it'
            If System.IO.Directory.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, STR_TEMPIMAGE_FOLDER)) Then
                For Each tempFile In System.IO.Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, STR_TEMPIMAGE_FOLDER))
                    ' String.Contains throws on a Nothing argument, so when images are present
                    ' m_sSessionId must already be set through Initialise(sSessionID). The match
                    ' fits the <session>_<name> copies made in GetAndProcessSVGForDiagram.
                    If System.IO.Path.GetFileName(tempFile).Contains(m_sSessionId) Then
                        ' Rebuilds the full path from the bare file name under the same folder,
                        ' which points to the same file as tempFile.
                        System.IO.File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IP/TempImage/" & System.IO.Path.GetFileName(tempFile)))
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Value from the last bIsLibnetEncy call; False until one has run.
    ''' </summary>
    Public Function isSalibnet() As Boolean
        Return (m_IsSalibnet)
    End Function

    ''' <summary>
    ''' Value from the last bIsWorkSpaceEncy call; False until one has run.
    ''' </summary>
    Public Function isWSEnabled() As Boolean
        Return (m_IsWSEnabled)
    End Function

    Public Function getStyleSheetFolder() As String
        Return m_strStylesheetFolder
    End Function

    ' create Temporary Folder  
    Public Function GlobalSetupTemporaryFolder() As String
        ' Creates a new folder on every call and only overwrites the field. Unlike
        ' OpenEncyclopediaByArgs, it does not clear the previous folder first.
        SetupTemporaryFolder()
        Return m_strTempOutputFolder
    End Function

    ''' <summary>
    ''' Builds &lt;base&gt;\{guid}\ and stores it in m_strTempOutputFolder. The base is the
    ''' TempFolder app setting under CalledFromSaxt, otherwise the system temp path. For example,
    ''' base C:\Temp gives C:\Temp\{3f2a...}\ once the braced guid and the trailing separator are
    ''' added.
    ''' </summary>
    Private Sub SetupTemporaryFolder()
        Dim newGuid As System.Guid
        newGuid = System.Guid.NewGuid()

        Dim strTemp As String
        strTemp = String.Empty

        If m_enumInvocation = InvocationCall.CalledFromSaxt Then
            strTemp = ConfigurationManager.AppSettings("TempFolder")
        End If
        ' AppSettings returns Nothing for a missing key. Normalising it to empty sends both a
        ' missing setting and a blank setting to GetTempPath.
        If strTemp Is Nothing Then
            strTemp = String.Empty
        End If
        If strTemp.Length <= 0 Then
            strTemp = System.IO.Path.GetTempPath()
        End If
        ' Add trailing separator if not present
        If Not strTemp.EndsWith(Path.DirectorySeparatorChar) Then
            strTemp = strTemp + Path.DirectorySeparatorChar
        End If
        ' The B format wraps the guid in braces, and each call gets a fresh guid, so no two calls
        ' share a folder.
        strTemp = strTemp + newGuid.ToString("B")
        Try
            System.IO.Directory.CreateDirectory(strTemp)
        Catch exc As System.Exception
            ' CreateDirectory does not fail when the folder already exists. Real failures, such as
            ' an invalid TempFolder path or missing permission, surface as
            ' UnableToCreateTempFolder.
            Throw New SAWrapperException(Exceptions.UnableToCreateTempFolder, exc)
        End Try
        ' Stored with a trailing separator so later code can append file names directly, e.g. &
        ' "assembly_tmp.xml".
        m_strTempOutputFolder = strTemp + Path.DirectorySeparatorChar
        ' The IPTemplate setter copies into m_strTempOutputFolder, so the default template can
        ' only be set after the field is assigned above.
        If (m_enumInvocation = InvocationCall.CalledFromSaxt) Then
            ' Set default Template
            IPTemplate = STR_DEFAULT_TEMPLATE_FILE
        End If
    End Sub

    ''' <summary>
    ''' Reads the DB user and password from SAService.exe.config next to this assembly, at the add
    ''' entries named DBUser and DBPassword under the SAServer remoting application, taking each
    ''' connectionString attribute. Both outputs start empty. A missing file or user entry leaves
    ''' them empty, and a user without a password entry is cleared too, so the pair is all or
    ''' nothing.
    ''' </summary>
    Private Sub GetDBUserPasswordFromConfFileForVisio(ByRef DBUserName As String, ByRef DBPassword As String)
        Dim objDOMXml As New System.Xml.XmlDocument
        Dim strConfPath As String = String.Empty
        Dim strUserPath As String = String.Empty
        Dim strPSWDPath As String = String.Empty
        strConfPath = System.IO.Path.GetDirectoryName(Me.GetType.Assembly.Location)
        strConfPath = strConfPath & Path.DirectorySeparatorChar & STR_VISIO_CONFIG    'SAService.exe.config
        DBUserName = String.Empty
        DBPassword = String.Empty
        If System.IO.File.Exists(strConfPath) = True Then
            ' XmlDocument.Load throws on malformed XML. Nothing here catches it, and
            ' SetupConnectionCommonNoProvider calls this outside its Try, so the exception reaches
            ' that method's caller unwrapped.
            objDOMXml.Load(strConfPath)

            strUserPath = "//configuration/system.runtime.remoting/application[@name='SAServer']/connectionStrings/add[@name='DBUser']"
            strPSWDPath = "//configuration/system.runtime.remoting/application[@name='SAServer']/connectionStrings/add[@name='DBPassword']"
            Dim CurrentNode As System.Xml.XmlNode = objDOMXml.SelectSingleNode(strUserPath)
            If Not CurrentNode Is Nothing Then
                DBUserName = GetXMlAttValue(CurrentNode, "connectionString")
                CurrentNode = objDOMXml.SelectSingleNode(strPSWDPath)
                If Not CurrentNode Is Nothing Then
                    DBPassword = GetXMlAttValue(CurrentNode, "connectionString")
                Else
                    DBUserName = String.Empty
                    DBPassword = String.Empty
                End If
            End If
        End If
    End Sub

    'INTERNAL - this just appends to connectionstring the specific tags for sql 
    Private Sub SetupConnectionCommonNoProvider_ex(ByRef sConnection As String, ByVal lEncyType As Long, ByVal sServer As String, ByRef bWinSecurity As Boolean)
        SetupConnectionCommonNoProvider(sConnection, LNG_ENCYTYPESQL, sServer, bWinSecurity)
    End Sub
    'INTERNAL - this just appends to connectionstring the specific tags for sql 
    Private Sub SetupConnectionCommonNoProvider(ByRef sConnection As String, ByVal lEncyType As Long, ByVal sServer As String, ByRef bWinSecurity As Boolean)
        ' Builds the provider-less connection string into both sConnection and m_ConnString.
        ' Credentials come from the configuration (CalledFromSaxt) or SAService.exe.config
        ' (CalledFromVisio); with no user name, bWinSecurity stays True. Example, SQL Server with
        ' no user and server SRV: Integrated Security=SSPI;Data Source=SRV. With user an it
        ' becomes User ID=an;Password=...;Data Source=SRV and bWinSecurity becomes False.
        Dim sUser As String
        Dim sPassword As String
        sConnection = String.Empty
        sUser = String.Empty
        sPassword = String.Empty
        ' Windows security is the default until a user name is found.
        bWinSecurity = True
        Dim connectionString As System.Configuration.ConnectionStringSettings

        If m_enumInvocation = InvocationCall.CalledFromSaxt Then
            Try
                ' The DBUser entry's connectionString holds only the user name, not a full
                ' connection string. The password entry is looked up only when a user exists.
                connectionString = ConfigurationManager.ConnectionStrings(STR_CONFIG_DBUSER)
                If Not connectionString Is Nothing Then
                    sUser = connectionString.ConnectionString
                    connectionString = ConfigurationManager.ConnectionStrings(STR_CONFIG_DBPASSWORD)
                    If Not connectionString Is Nothing Then
                        sPassword = connectionString.ConnectionString
                    End If
                End If
            Catch configFileException As System.Exception
                ' Error Reading configuration file
                WriteEventLogError("SAXT: " & configFileException.Message)
                ' ConfigurationManager errors, such as a malformed config file, are logged and
                ' rethrown as ErrorReadingConfigFile.
                Throw New SAWrapperException(Exceptions.ErrorReadingConfigFile, configFileException)
            End Try
        End If
        If m_enumInvocation = InvocationCall.CalledFromVisio Then
            GetDBUserPasswordFromConfFileForVisio(sUser, sPassword)
        End If
        ' An lEncyType other than SQL or Oracle adds nothing, so sConnection stays empty and that
        ' empty string becomes m_ConnString.
        If lEncyType = LNG_ENCYTYPESQL Then
            ' SQL win security looks like "Integrated Security=SSPI;" , user/password like "User ID=an;Password=pwd;" 
            If sUser = String.Empty Then ' win security used
                sConnection = sConnection & STR_SECURITYWINSQLTAG & STR_SECURITYWINSQL & ";"
            Else
                bWinSecurity = False 'username and password used, not win security
                sConnection = sConnection & STR_USERTAG & sUser & ";"
                sConnection = sConnection & STR_PASSWORDTAG & sPassword & ";"
            End If
            sConnection = sConnection & STR_SERVERTAG & sServer
        ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
            ' Oracle win security looks like "OSAuthent=1;" user/password like "User ID=an;Password=pwd;"
            If sUser = String.Empty Then ' win security used
                sConnection = sConnection & STR_SECURITYWINORACLETAG & STR_SECURITYWINORACLE & ";"
            Else
                bWinSecurity = False 'username and password used, not win security
                sConnection = sConnection & STR_USERTAG & sUser & ";"
                sConnection = sConnection & STR_PASSWORDTAG & sPassword & ";"
            End If
            sConnection = sConnection & STR_SERVERTAG & sServer
        End If
        ' Kept for report runs: each SAReportRunner receives this string as StrConn_access.
        m_ConnString = sConnection
    End Sub

    ''' <summary>
    ''' Same string with the OLE DB provider in front, for SA's own connection and the UDL file,
    ''' e.g. Provider=SQLOLEDB.1;Integrated Security=SSPI;Data Source=SRV. m_ConnString keeps the
    ''' form without the provider.
    ''' </summary>
    Private Sub SetupConnectionCommon(ByRef sConnection As String, ByVal lEncyType As Long, ByVal sServer As String, ByRef bWinSecurity As Boolean)
        SetupConnectionCommonNoProvider(sConnection, lEncyType, sServer, bWinSecurity)
        If lEncyType = LNG_ENCYTYPESQL Then
            ' SQL provider looks like "Provider=SQLOLEDB.1;"  
            sConnection = STR_PROVIDERTAG & STR_PROVIDERSQL & ";" + sConnection
        ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
            ' Oracle provider looks like "Provider=OraOLEDB.Oracle.1;"
            sConnection = STR_PROVIDERTAG & STR_PROVIDERORACLE & ";" + sConnection
        End If
    End Sub

    'Adds a named value to a query so that it is not pasted into the SQL text
    Private Sub AddQueryParameter(ByVal command As DbCommand, ByVal name As String, ByVal value As String)
        ' Binds the value through the provider's own parameter object. The name carries no prefix;
        ' the @ or : marker is written in the SQL text. A Nothing value is stored as an empty
        ' string.
        Dim parameter As DbParameter = command.CreateParameter()
        parameter.ParameterName = name
        If value Is Nothing Then
            value = String.Empty
        End If
        parameter.Value = value
        command.Parameters.Add(parameter)
    End Sub

    '// SAXT still needs to use SA's sa2001.dll to build the SAClass group
    '// This should be moved to rendersvg.xsl eventually
    '//START SA2001
    Private Sub StartSA()
        ' Creates the SA2001 automation object, replaces both lock collections, waits until
        ' Lexus_Visible reports True, then builds SAEncy around the new SAApp. Every method based
        ' on SAApp or SAEncy needs this to have run, through the enumCalledFrom constructor,
        ' Initialise() or OpenEncyclopediaByArgs.
        Dim cErr As Long = 0
        Try
            SAApp = New SA2001.Lexus()
        Catch exc As System.Exception
            ' COM activation failures, for example SA2001 not being registered, surface as
            ' ErrorStartingSA2001.
            Throw New SAWrapperException(Exceptions.ErrorStartingSA2001, exc)
        End Try
        ' dont change the error code number 
        If cErr = 0 Then
            ' New collections: wrappers held from an earlier SA instance are dropped rather than
            ' reused against the new one.
            SAObjects = New Collection
            SADiagObjects = New Collection

            ' SAApp.Visible seems to cause an exception when entering ValidateXMLAttribBufferAndMaybeCreateObject in SA2001
            Do
            Loop While Not SAApp.Lexus_Visible()
            ' SAEncy keeps both SAApp and this SAapplication. It calls back into CanBeEdited and
            ' CanBeNewedInDiagram when it builds symbol metadata.
            SAEncy = New SAEncyObject(SAApp, Me)
        Else
            Throw New SAWrapperException(Exceptions.SA2001failedtoinitialize)
        End If
    End Sub


    ' Set up the SAapplication i.e. default folders for assembly template , stylesheets and report  
    Public Sub New()
        ' Parameterless form used by SAXT. It reads the optional logging, cache, debug and
        ' log-folder settings and derives the report, stylesheet and template folders from the
        ' SA2001 install path. SA is not started here; Initialise or OpenEncyclopediaByArgs starts
        ' it later.
        Try
            If ConfigurationManager.AppSettings(CONFIG_APP_LOGGING) IsNot Nothing Then
                ' CType converts True/False text to Boolean. If any value cannot be converted,
                ' control jumps to the empty Catch and the remaining settings are left unread.
                m_bAppLogging = CType(ConfigurationManager.AppSettings(CONFIG_APP_LOGGING), Boolean)
            End If

            If ConfigurationManager.AppSettings(CONFIG_APP_FILE_CACHE) IsNot Nothing Then
                m_sFileCache = ConfigurationManager.AppSettings(CONFIG_APP_FILE_CACHE)
                ' Length used as a condition: any non-zero length counts as True, so an empty
                ' value gets no backslash. For example, D:\cache becomes D:\cache\.
                If (m_sFileCache.Length) Then
                    If Not m_sFileCache.EndsWith("\") Then
                        m_sFileCache = m_sFileCache + "\"
                    End If
                End If
            End If

            If ConfigurationManager.AppSettings(CONFIG_APP_DEBUG) IsNot Nothing Then
                m_bDebug = CType(ConfigurationManager.AppSettings(CONFIG_APP_DEBUG), Boolean)
            End If

            If ConfigurationManager.AppSettings(CONFIG_APP_LOG_FOLDER) IsNot Nothing Then
                m_sLog_Folder = ConfigurationManager.AppSettings(CONFIG_APP_LOG_FOLDER)
                If (m_sLog_Folder.Length) Then
                    If Not m_sLog_Folder.EndsWith("\") Then
                        m_sLog_Folder = m_sLog_Folder + "\"
                    End If
                End If
            End If
        Catch
        End Try

        SAObjects = New Collection
        SADiagObjects = New Collection
        ' Only the first call reads the registry; GetSA2001ExePath caches the folder for the two
        ' calls after it.
        m_strReportFolder = GetSA2001ExePath() & STR_DEFAULT_REPORT_FOLDER
        m_strStylesheetFolder = GetSA2001ExePath() & STR_DEFAULT_STYLESHEET_FOLDER
        m_strTemplateFolder = GetSA2001ExePath() & STR_DEFAULT_TEMPLATE_FOLDER
        ' Set last, since nothing above reads it. SetupTemporaryFolder reads it later to decide
        ' whether to use the TempFolder setting.
        m_enumInvocation = InvocationCall.CalledFromSaxt

    End Sub
    ' set up new saapplication by using start SA method and temp folder
    Public Sub New(ByVal enumCalledFrom As InvocationCall)
        ' Starts SA immediately but sets no report, stylesheet or template folder, so the methods
        ' that build paths from those folders need the parameterless constructor. StartSA does not
        ' read m_enumInvocation, so setting it afterwards is enough.
        SAObjects = New Collection
        SADiagObjects = New Collection
        StartSA()
        m_enumInvocation = enumCalledFrom
    End Sub

    Public Sub Initialise()
        ' Starts SA only once; repeated calls do nothing while SAApp exists.
        If SAApp Is Nothing Then
            StartSA()
        End If
    End Sub
    Public Sub Initialise(ByVal sSessionID As String)
        ' Only records the session id; SA is not started here.
        m_sSessionId = sSessionID
    End Sub


    ' Set Template  
    Public Property IPTemplate() As String
        'Read Template XML
        Get
            Return m_strCurrentTemplateFile
        End Get
        Set(ByVal Value As String)
            ' GetTemplatePath rejects a name outside the template folder before any state changes,
            ' so a rejected name leaves the previous template in place.
            Dim strTemplatePath As String = GetTemplatePath(Value)
            m_strCurrentTemplateFile = Value

            'Copy template file across to temp folder - will be checked out daily 
            'Ensure daily checks out before copying across 
            If System.IO.File.Exists(m_strTempOutputFolder & "assembly_tmp.xml") Then
                System.IO.File.Delete(m_strTempOutputFolder & "assembly_tmp.xml")
            End If

            ' Copies the template into the session folder as assembly_tmp.xml. File.Copy without
            ' overwrite fails on an existing target, hence the delete above. SetupTemporaryFolder
            ' must have run first so the folder exists.
            System.IO.File.Copy(strTemplatePath, m_strTempOutputFolder & "assembly_tmp.xml")
            ' Clears ReadOnly and other attributes on the copy so the next delete or replacement
            ' of it succeeds.
            System.IO.File.SetAttributes(m_strTempOutputFolder & "assembly_tmp.xml", IO.FileAttributes.Normal)

            'write to current.txt for debugging purposes
            If System.IO.File.Exists(m_strTempOutputFolder & "current.txt") Then
                System.IO.File.Delete(m_strTempOutputFolder & "current.txt")
            End If
            Dim sw As StreamWriter
            ' current.txt records the template name. It is recreated on each set, so it only ever
            ' holds the latest value.
            sw = System.IO.File.CreateText(m_strTempOutputFolder & "current.txt")
            sw.WriteLine(Value)
            sw.Close()
        End Set
    End Property


    Public Function GetIPTemplate() As String
        Return IPTemplate
    End Function

    ''' <summary>
    ''' Method form of the IPTemplate setter, with the same copy side effects.
    ''' </summary>
    Public Sub SetIPTemplate(ByVal Value As String)
        IPTemplate = Value
    End Sub

    ''' <summary>
    ''' Lists every *.xml in the template folder and marks the active one. For example, with A.xml
    ''' active: &lt;templates&gt;&lt;template name="A.xml" current="Y" /&gt;&lt;template
    ''' name="B.xml" /&gt;&lt;/templates&gt;. The comparison with m_strCurrentTemplateFile is exact,
    ''' including case.
    ''' </summary>
    Public Function GetIPTemplates() As String
        Dim di As New IO.DirectoryInfo(m_strTemplateFolder)
        Dim fi As System.IO.FileInfo
        Dim fis As System.IO.FileInfo()

        Dim strTemplates As String = "<templates>"
        fis = di.GetFiles("*.xml")
        For Each fi In fis
            If fi.Name = m_strCurrentTemplateFile Then
                strTemplates = strTemplates & "<template name=""" & fi.Name & """ current=""Y"" />"
            Else
                strTemplates = strTemplates & "<template name=""" & fi.Name & """ />"
            End If
        Next
        strTemplates = strTemplates & "</templates>"

        Return strTemplates
    End Function


    ''' <summary>
    ''' Pass-through to SA; SAApp must exist.
    ''' </summary>
    Function lCheckOutVISIOLicense() As Long
        Return SAApp.Lexus_VISIOCheckOutLicense()
    End Function
    Function lCheckInVISIOLicense() As Long
        Return SAApp.Lexus_VISIOCheckInLicense()
    End Function

    ''' <summary>
    ''' Before SA is started, takes the SA-XT-Read-Write or SA-XT-Read license through the tl_
    ''' functions, tagged with m_sSessionId, and returns 1 on success or 0 otherwise. It also
    ''' remembers bUpdater for OpenEncyclopediaByArgs. Once SAApp exists, the request goes to SA and
    ''' SA's result is returned instead.
    ''' </summary>
    Function lCheckOutSAXTLicense(ByVal bUpdater As Boolean) As Long
        If SAApp Is Nothing Then
            m_bUpdater = bUpdater
            tl_InitLicense()
            tl_SetNoLicenseWizard()
            Dim iNumLeft As Integer
            lCheckOutSAXTLicense = 0
            If bUpdater Then  ' Read/Write
                ' The license name depends on the mode, and m_sSessionId identifies the holder for
                ' the matching check-in.
                Dim LicenseCheckResult As Boolean = tl_CheckoutName("SA-XT-Read-Write", "NO LONGER USED", m_sSessionId, 2, iNumLeft)
                If LicenseCheckResult Then
                    lCheckOutSAXTLicense = 1
                    m_bLicenseCheckedOut = True

                End If
            Else  ' Read Only 
                Dim LicenseCheckResult As Boolean = tl_CheckoutName("SA-XT-Read", "NO LONGER USED", m_sSessionId, 2, iNumLeft)
                If LicenseCheckResult Then
                    lCheckOutSAXTLicense = 1
                    m_bLicenseCheckedOut = True
                End If
            End If
        Else
            lCheckOutSAXTLicense = SAApp.Lexus_SAXTCheckOutLicense(bUpdater)
        End If
    End Function

    Function lCheckInSAXTLicense(ByVal bUpdater As Boolean) As Long
        ' Returns a tl_ license only if one was taken before SA started; otherwise SA is asked.
        ' bUpdater must match the checkout, because the license name is chosen from it.
        If SAApp Is Nothing And m_bLicenseCheckedOut = True Then

            tl_SetNoLicenseWizard()
            If bUpdater Then  ' Read/Write
                tl_CheckinName("SA-XT-Read-Write", m_sSessionId)
            Else  ' Read Only 
                tl_CheckinName("SA-XT-Read", m_sSessionId)
            End If
            ' Cleared so OpenEncyclopediaByArgs does not return the same license twice.
            m_bLicenseCheckedOut = False
            lCheckInSAXTLicense = 1
        Else

            lCheckInSAXTLicense = SAApp.Lexus_SAXTCheckInLicense(bUpdater)
        End If
    End Function


    ' get check out license for REST Webesrvice 
    Function lCheckOutSAXTWSLicense() As Long
        ' Web-service license pass-throughs; SAApp must exist.
        Return SAApp.Lexus_SAXTWSCheckOutLicense()
    End Function

    ' get check-in license for REST Webesrvice 
    Function lCheckInSAXTWSLicense() As Long
        Return SAApp.Lexus_SAXTWSCheckInLicense()
    End Function

    'Public Functions 
    ' return all the diagrams from Encyclopedia 
    Public Function GetAllDiagramXML() As String
        ' Pass-through to SAEncyObject. It needs StartSA to have run and, for encyclopedia data,
        ' an open encyclopedia.
        Return SAEncy.GetAllDiagramXML()
    End Function

    ' Get filterd Definition XML
    Public Function GetFilteredDefinitionsXML(ByVal strkeyedName As String, ByVal minorType As Integer) As String
        Return SAEncy.GetFilteredDefinitionXML(strkeyedName, minorType)
    End Function

    ' return filterd Diagram XML
    Public Function GetFilteredDiagramXML(ByVal strWildCardName As String, ByVal minorType As Integer) As String
        Return SAEncy.GetFilteredDiagramXML(strWildCardName, minorType)
    End Function

    'save Template or report file to the server
    Public Function SaveFile(ByVal strExternalFileName As String, ByVal strInternalFileName As String) As Boolean
        ' SAEncy deletes any internal file with that name before importing, so this replaces a
        ' file rather than adding a second one.
        Return SAEncy.SaveFile(strExternalFileName, strInternalFileName)
    End Function

    'Pass full temp path of  the file (diamondsave.ogx) 
    Public Function GetFile(ByVal strExternalFileName As String, ByVal strInternalFileName As String) As Boolean
        ' Exports the internal file through SA. Returns False when SA reports an error or the
        ' isaimf interface is unavailable.
        Return SAEncy.GetFile(strExternalFileName, strInternalFileName)
    End Function

    ''' <summary>
    ''' Reads a file straight from the FILES table without SA and writes its bytes to
    ''' strExternalFileName. Returns True only for a non-empty blob; a missing row returns False.
    ''' Any connection or query failure becomes ErrorOpeningCatalog. SQL Server matches the name
    ''' exactly, while Oracle compares both sides upper-cased.
    ''' </summary>
    Public Function GetFile(ByVal strExternalFileName As String, ByVal strInternalFileName As String, ByVal lEncyType As Long, ByVal sServer As String, ByVal sEncyclopedia As String, ByVal bWinSecurity As Boolean) As Boolean
        Dim bFileFound As Boolean = False
        Dim command As DbCommand
        Dim sConnection As String = ""
        SetupConnectionCommonNoProvider_ex(sConnection, lEncyType, sServer, bWinSecurity)

        Dim connection As DbConnection = Nothing
        Try
            Dim sQuery As String
            If lEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()

                ' Switches the Oracle session to the encyclopedia schema. The name is upper-cased
                ' and embedded double quotes are doubled so it stays one quoted identifier; e.g.
                ' my"ency becomes "MY""ENCY".
                sQuery = "alter session set current_schema = """ & UCase(sEncyclopedia).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = sQuery
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                ' On SQL Server each encyclopedia is a separate database, reached by switching the
                ' open connection.
                connection.ChangeDatabase(sEncyclopedia)
            End If

            sQuery = ""
            If lEncyType = LNG_ENCYTYPESQL Then
                sQuery = "select data from files where name = @pFileName"
            ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                sQuery = "SELECT DATA From ""FILES"" WHERE (UPPER(NAME) = UPPER(:pFileName))"
            End If
            command = connection.CreateCommand
            command.CommandText = sQuery
            AddQueryParameter(command, "pFileName", strInternalFileName)

            ' ExecuteScalar returns Nothing when no row matches, and the cast passes Nothing
            ' through. A NULL DATA value arrives as DBNull instead, which DirectCast rejects with
            ' InvalidCastException, reported as ErrorOpeningCatalog.
            Dim image As Byte() = DirectCast(command.ExecuteScalar(), Byte())
            If image IsNot Nothing AndAlso image.Length > 0 Then
                File.WriteAllBytes(strExternalFileName, image)
                bFileFound = True
            End If

            ' Closed here and again in Finally; ADO.NET allows closing twice.
            connection.Close()
        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        Finally
            If connection IsNot Nothing Then connection.Close()
        End Try
        Return bFileFound
    End Function

    'CheckOut Diagram DGX File
    Public Function CheckOut(ByVal diagramddid As Long, ByVal strMachineName As String, ByVal strErrorMessage As String) As Boolean
        Return SAEncy.CheckOut(diagramddid, strMachineName, strErrorMessage)
    End Function
    'CheckIN Diagram DGX File
    Public Function CheckIn(ByVal diagramddid As Long) As Boolean
        Return SAEncy.CheckIn(diagramddid)
    End Function

    'DELETE diagram/definition
    Public Sub Delete(ByVal ddid As Integer, ByVal SAClass As Long)
        ' Locks and deletes a diagram or definition by ddid; any other SAClass does nothing. For a
        ' diagram, GetDiagramLockForItem throws if this instance already holds it and otherwise
        ' caches it. For a definition, GetLockForDefinition does the same through SAObjects. If
        ' the delete itself fails, the cached wrapper is released before FailedtoDeleteObject is
        ' thrown.
        If SAClass = CLASS_DIAGRAM Then
            Dim objDiagram As Diagram
            Try
                ' The lock call only caches a wrapper. The COM Diagram used for Delete is fetched
                ' separately from the encyclopedia.
                GetDiagramLockForItem(ddid)
                objDiagram = SAApp.Lexus_Encyclopedia.GetDiagramById(ddid)
            Catch exc As SAException.SAWrapperException
                ' SAWrapperException thrown by GetDiagramObject if there is a problem
                ' and re-thrown by GetDiagramLockForItem
                Throw
            End Try
            Try
                objDiagram.Delete()
            Catch exc As System.Runtime.InteropServices.COMException
                ' Drops the wrapper just cached, so a retry is not refused as already locked.
                ReleaseDiagramObject(ddid)
                Throw New SAWrapperException(Exceptions.FailedtoDeleteObject, exc)
            End Try
        ElseIf SAClass = CLASS_DEFINITION Then
            Dim objDefinition As Definition
            Try
                GetLockForDefinition(ddid)
                objDefinition = SAApp.Lexus_Encyclopedia.GetDefinitionById(ddid)
            Catch exc As System.Runtime.InteropServices.COMException
                Throw New SAWrapperException(Exceptions.Failedtogetdefinitionobject, exc)
            Catch exc As SAException.SAWrapperException
                ' SAWrapperException thrown by GetDefinitionObject if there is a problem
                ' and re-thrown by GetLockForDefinition
                Throw
            End Try
            Try
                objDefinition.Delete()
            Catch exc As System.Runtime.InteropServices.COMException
                ' Same cleanup for definitions: this removes the "_" & ddid entry from SAObjects.
                ReleaseObject(ddid)
                Throw New SAWrapperException(Exceptions.FailedtoDeleteObject, exc)
            End Try

        End If
    End Sub

    ' get SVG for Diagram  
    Public Function GetSVGForDiagram(ByVal diagramddID As Long, ByVal strFileName As String) As Boolean
        ' Converts the diagram to SVG at strFileName through SA's DGX interface; returns False on
        ' any SA error code.
        Return SAEncy.GetSVGForDiagram(diagramddID, strFileName)
    End Function

    Public Function GetDGXFileName(ByVal diagramddID As Long) As String
        Return SAEncy.GetDGXFileName(diagramddID)
    End Function

    'Package Visalize code 

    'Save the visualized result for callback
    Public Sub SetInterSave(ByVal bSave As Boolean)
        ' These forward to the clsPartVis object that SAEncy builds in SetPartVisBackEndObject.
        ' That runs only at the end of OpenEncyclopediaByArgs, so an encyclopedia must be open
        ' before these calls are made.
        SAEncy.SetInterSave(bSave)
    End Sub

    Public Function GetInterSave() As Boolean
        Return SAEncy.GetInterSave()
    End Function


    'Set XT temp path
    Public Sub SetXTTmpPath(ByVal sTmp As String)
        SAEncy.SetXTTmpPath(sTmp)
    End Sub

    Public Function GetXTTmpPath() As String
        Return SAEncy.GetXTTmpPath()
    End Function

    Public Sub SetXTSavePath(ByVal sSave As String)
        SAEncy.SetXTSavePath(sSave)
    End Sub

    Public Function GetXTSavePath() As String
        Return SAEncy.GetXTSavePath()
    End Function

    Public Sub SetXTSessionID(ByVal sSessID As String)
        SAEncy.SetXTSessionID(sSessID)
    End Sub

    Public Function GetXTSessionID() As String
        Return SAEncy.GetXTSessionID()
    End Function

    Public Sub SetSaveFileName(ByVal sSave As String)
        SAEncy.SetSaveFileName(sSave)
    End Sub

    Public Function GetSaveFileName() As String
        Return SAEncy.GetSaveFileName()
    End Function

    Public Sub SetTimeEnabled(ByVal sTimeEnabled As String)
        SAEncy.SetTimeEnabled(sTimeEnabled)
    End Sub

    Public Function GetTimeEnabled() As String
        Return SAEncy.GetTimeEnabled()
    End Function

    Public Sub SetTmpPropName(ByVal sName As String)
        SAEncy.SetTmpPropName(sName)
    End Sub

    Public Function GetTmpPropName() As String
        Return SAEncy.GetTmpPropName()
    End Function

    Public Function Srvr_Err() As Integer
        Return SAEncy.Srvr_Err()
    End Function

    Public Sub SetCmpFlag(ByVal iFl As Integer)
        SAEncy.SetCmpFlag(iFl)
    End Sub

    Public Sub PopulateClctns(ByVal colObjs As Collection)
        SAEncy.PopulateClctns(colObjs)
    End Sub

    Public Function Visualize(ByVal colLocal As Collection, ByRef sDNames As String, ByRef sDOpacity As String, ByRef sTimeProp As String, ByRef sTmeEnbled As String) As Integer
        ' Points the back end's temp path at this session's folder before every run, replacing any
        ' earlier SetXTTmpPath value.
        SAEncy.SetXTTmpPath(m_strTempOutputFolder)
        Return SAEncy.Visualize(colLocal, sDNames, sDOpacity, sTimeProp, sTmeEnbled)
    End Function

    Public Function GetSVGContent() As String
        Return SAEncy.GetSVGContent()
    End Function


    'check SA status to determine to report in foreground or background.
    Public Function CheckSARunning() As Boolean
        ' False when SA has not been started; otherwise whatever Lexus_Visible reports.
        Dim bRunning As Boolean = False
        If SAApp IsNot Nothing Then
            If (SAApp.Lexus_Visible) Then
                bRunning = True
            Else
                bRunning = False
            End If
        End If

        Return bRunning
    End Function

    ''' <summary>
    ''' Looks up sAuthUser's AuditID in the catalog database named by SA2001.ini, comparing the
    ''' upper-cased name with UPPER(UserName). Returns an empty string when no user matches, because
    ''' Convert.ToString(Nothing) is empty.
    ''' </summary>
    Public Function GetEMAuditId(ByVal lEncyType As Long, ByVal sServer As String, ByVal sAuthUser As String) As String
        Dim util As SADUTILSLib.Utils
        util = New SADUTILSLib.Utils
        ' get_ReadSetting receives the key and the built-in catalog name; the result is the
        ' database or schema this method connects to.
        Dim sEncyName As String = util.get_ReadSetting("SA2001.ini", "SYSTEMARCHITECT", DefaultCatalogNameIni, DefaultCatalogName)
        Dim bWinSecurity As Boolean
        Dim sAuditID As String = String.Empty
        Dim sConnection As String = String.Empty

        SetupConnectionCommonNoProvider_ex(sConnection, lEncyType, sServer, bWinSecurity)

        Try
            Dim connection As DbConnection
            Dim command As DbCommand
            Dim sQuery As String
            If lEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()

                sQuery = "alter session set current_schema = """ & UCase(sEncyName).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = sQuery
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                connection.ChangeDatabase(sEncyName)
            End If

            sQuery = ""
            If lEncyType = LNG_ENCYTYPESQL Then
                sQuery = "SELECT AuditID From [User] WHERE (UPPER(UserName) = @pUserName)"
            ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                sQuery = "SELECT AuditID From ""User"" WHERE (UPPER(UserName) = :pUserName)"
            End If
            command = connection.CreateCommand
            command.CommandText = sQuery
            AddQueryParameter(command, "pUserName", UCase(sAuthUser))

            sAuditID = Convert.ToString(command.ExecuteScalar())
            connection.Close()

        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        End Try

        Return sAuditID

    End Function


    ''' <summary>
    ''' Exact, case-sensitive string equality; for example 10.1 against 10.1.0 fails.
    ''' </summary>
    Private Function VerifyCatalogVersion(ByVal CatalogVersion As String, ByVal XTVersion As String) As Boolean
        If CatalogVersion.Equals(XTVersion) Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Returns &lt;Parameter&gt; with one &lt;Ency&gt; element for each encyclopedia the user can
    ''' reach, directly or through any group. It first checks that the catalog's LASTMAINTAINEDBY
    ''' value equals XTVersion, then finds the user id, then walks up through UserGroups. At each id
    ''' it collects EncyIDs from UserEncyRole and resolves them to names. Names are deduplicated in
    ''' a Hashtable, so output order follows the Hashtable, not the database.
    ''' </summary>
    Public Function GetEMEncys(ByVal lEncyType As Long, ByVal sServer As String, ByVal sAuthUser As String, ByVal XTVersion As String) As String
        Dim bCatalogVersionMatches As Boolean


        Dim colGroups As Collection
        colGroups = New Collection
        Dim util As SADUTILSLib.Utils
        util = New SADUTILSLib.Utils
        Dim sEncyName As String = util.get_ReadSetting("SA2001.ini", "SYSTEMARCHITECT", DefaultCatalogNameIni, DefaultCatalogName)
        Dim bWinSecurity As Boolean
        Dim sConnection As String = String.Empty
        Dim strXML As String = String.Empty
        Dim EncySet As New Hashtable

        SetupConnectionCommonNoProvider_ex(sConnection, lEncyType, sServer, bWinSecurity)

        ' Two connections are needed because a reader stays open on connection2 while connection
        ' runs the EncyName lookups. Without multiple active result sets, a SQL Server connection
        ' cannot run another command while a reader is open on it.
        Dim connection, connection2 As DbConnection
        Try
            Dim command, command2 As DbCommand
            Dim sQuery, strValues As String
            Dim strTmp As String
            Dim strUID, strEID As String
            Dim vtReader As DbDataReader
            Dim vtTmp As Integer
            Dim i As Integer

            strXML = "<Parameter>" + vbCrLf

            ' Get user's groups
            If lEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection2 = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()
                connection2.Open()

                sQuery = "alter session set current_schema = """ & UCase(sEncyName).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = sQuery
                command.ExecuteNonQuery()

                command = connection2.CreateCommand
                command.CommandText = sQuery
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection2 = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                connection2.Open()

                connection.ChangeDatabase(sEncyName)
                connection2.ChangeDatabase(sEncyName)
            End If

            sQuery = ""
            Dim CatalogNameVersion As String
            If lEncyType = LNG_ENCYTYPESQL Then
                sQuery = "SELECT Value From [Version] WHERE (UPPER(Name) = '" + UCase("LASTMAINTAINEDBY") + "')"
            ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                sQuery = "SELECT Value From Version WHERE (UPPER(Name) = '" + UCase("LASTMAINTAINEDBY") + "')"
            End If
            command = connection.CreateCommand
            command.CommandText = sQuery

            CatalogNameVersion = Convert.ToString(command.ExecuteScalar())

            ' On a mismatch both connections are closed and an exception is thrown. The Catch
            ' below wraps it again, so the caller sees ErrorOpeningCatalog with another
            ' ErrorOpeningCatalog inside.
            bCatalogVersionMatches = VerifyCatalogVersion(CatalogNameVersion, XTVersion)
            If Not bCatalogVersionMatches Then
                connection.Close()
                connection2.Close()
                Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, New System.Exception)
            End If

            ' Get userid
            sQuery = ""
            If lEncyType = LNG_ENCYTYPESQL Then
                sQuery = "SELECT UserID From [User] WHERE (UPPER(UserName) = @pUserName)"
            ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                sQuery = "SELECT UserID From ""User"" WHERE (UPPER(UserName) = :pUserName)"
            End If
            command = connection.CreateCommand
            command.CommandText = sQuery
            AddQueryParameter(command, "pUserName", UCase(sAuthUser))
            strUID = Convert.ToString(command.ExecuteScalar())
            ' The user's own id is the first entry; the loop below treats users and groups the
            ' same way.
            colGroups.Add(strUID)

            ' colGroups serves as both queue and result. i moves forward while parent groups are
            ' appended at the end. For example, user 7 in group 20, which is itself in group 3, is
            ' visited as 7, then 20, then 3, collecting encyclopedias at each step.
            i = 0
            ' Find all groups the user belongs to ...
            Do While i < colGroups.Count
                i = i + 1
                strUID = colGroups.Item(i).ToString

                sQuery = ""
                If lEncyType = LNG_ENCYTYPESQL Then
                    sQuery = "SELECT Parent From [UserGroups] WHERE (Child = " + strUID + ")"
                ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                    sQuery = "SELECT Parent From ""USERGROUPS"" WHERE (Child = " + strUID + ")"
                End If
                command = connection.CreateCommand
                command.CommandText = sQuery
                vtReader = command.ExecuteReader()

                ' add parent groups to list ...
                If vtReader.HasRows = True Then
                    Do While vtReader.Read()
                        vtTmp = vtReader.GetInt32(0)
                        strTmp = vtTmp.ToString
                        colGroups.Add(strTmp)
                    Loop
                End If
                ' Closed before connection runs its next command in the following iteration.
                vtReader.Close()

                ' Get enc-roles per user/group ...

                sQuery = ""
                If lEncyType = LNG_ENCYTYPESQL Then
                    sQuery = "SELECT Distinct EncyID From [UserEncyRole] WHERE (UserID = " + strUID + ")"
                ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                    sQuery = "SELECT Distinct EncyID From ""USERENCYROLE"" WHERE (UserID = " + strUID + ")"
                End If

                command2 = connection2.CreateCommand
                command2.CommandText = sQuery
                vtReader = command2.ExecuteReader()

                If vtReader.HasRows = True Then
                    Do While vtReader.Read()
                        sQuery = ""
                        vtTmp = vtReader.GetInt32(0)
                        strEID = vtTmp.ToString

                        If lEncyType = LNG_ENCYTYPESQL Then
                            sQuery = "SELECT EncyName From [Encyclopedia] WHERE (EncyID = " + strEID + ")"
                        ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                            sQuery = "SELECT EncyName From ""ENCYCLOPEDIA"" WHERE (EncyID = " + strEID + ")"
                        End If

                        command = connection.CreateCommand
                        command.CommandText = sQuery
                        ' Runs on connection while the EncyID reader is still open on connection2.
                        strValues = Convert.ToString(command.ExecuteScalar())

                        ' Only keys matter (every value is Nothing), so the Hashtable keeps one
                        ' entry per encyclopedia name.
                        If Not EncySet.ContainsKey(strValues) Then
                            EncySet.Add(strValues, Nothing)
                        End If
                    Loop
                End If
                vtReader.Close()
            Loop

            connection.Close()
            connection2.Close()

            Dim strEncyResult As Object
            For Each strEncyResult In EncySet.Keys
                ' Names are escaped with XMLEncode; for example R&D becomes <Ency>R&amp;D</Ency>.
                strXML = strXML + "<Ency>" + XMLEncode(strEncyResult.ToString) + "</Ency>" + vbCrLf
            Next

            strXML = strXML + "</Parameter>" + vbCrLf

            EncySet.Clear()
            EncySet = Nothing

        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        Finally
            ' On the success path the connections are already closed and a second Close is
            ' allowed; this matters on the error path.
            If connection IsNot Nothing Then connection.Close()
            If connection2 IsNot Nothing Then connection2.Close()
        End Try

        Return strXML
    End Function

    ''' <summary>
    ''' Escapes &amp;, &gt;, &lt; and the double quote for element text or double-quoted attributes.
    ''' &amp; is replaced first so the entities added by the later replacements are not escaped
    ''' again. For example, a&lt;"b"&amp;c becomes a&amp;lt;&amp;quot;b&amp;quot;&amp;amp;c.
    ''' Apostrophes are left unchanged.
    ''' </summary>
    Public Function XMLEncode(ByVal sStr As String) As String
        Return sStr.Replace("&", "&amp;").Replace(">", "&gt;").Replace("<", "&lt;").Replace("""", "&quot;")
    End Function

    ''' <summary>
    ''' Returns the stored XML for a user and encyclopedia pair from XTUserEncyXML. A "*" user or
    ''' encyclopedia maps to id 0, so calling with the defaults reads the row for UserID 0 and
    ''' EncyID 0. Returns an empty string when no row exists.
    ''' </summary>
    Public Function GetEMUserEncyXML(ByVal v_lngEncyType As Long, ByVal v_strServer As String, ByVal v_strAuthUser As String, Optional ByVal v_strUser As String = "*", Optional ByVal v_strEncy As String = "*") As String
        Dim util As SADUTILSLib.Utils
        util = New SADUTILSLib.Utils
        Dim sEncyName As String = util.get_ReadSetting("SA2001.ini", "SYSTEMARCHITECT", DefaultCatalogNameIni, DefaultCatalogName)
        Dim bWinSecurity As Boolean
        Dim sConnection As String = String.Empty
        Dim strUID, strEID, strXML As String
        strUID = String.Empty
        strEID = String.Empty
        strXML = String.Empty

        SetupConnectionCommonNoProvider_ex(sConnection, v_lngEncyType, v_strServer, bWinSecurity)

        Try
            Dim connection As DbConnection
            Dim command As DbCommand
            Dim strCmd As String

            If v_lngEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()

                strCmd = "alter session set current_schema = """ & UCase(sEncyName).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = strCmd
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                connection.ChangeDatabase(sEncyName)
            End If

            ' Get UserID ...
            If v_strUser = "*" Then
                strUID = "0"
            Else
                strCmd = ""
                If v_lngEncyType = LNG_ENCYTYPESQL Then
                    strCmd = "SELECT UserID From [User] WHERE (UPPER(UserName) = @pUserName)"
                ElseIf v_lngEncyType = LNG_ENCYTYPEORACLE Then
                    strCmd = "SELECT UserID From ""User"" WHERE (UPPER(UserName) = :pUserName)"
                End If

                command = connection.CreateCommand
                command.CommandText = strCmd
                AddQueryParameter(command, "pUserName", UCase(v_strUser))
                ' Both sides are compared upper-cased, so the name lookup ignores case.
                strUID = Convert.ToString(command.ExecuteScalar())
            End If

            ' Get EncyID ...
            If v_strEncy = "*" Then
                strEID = "0"
            Else
                strCmd = ""
                If v_lngEncyType = LNG_ENCYTYPESQL Then
                    strCmd = "SELECT EncyID From [Encyclopedia] WHERE (UPPER(EncyName) = @pEncyName)"
                ElseIf v_lngEncyType = LNG_ENCYTYPEORACLE Then
                    strCmd = "SELECT EncyID From ""ENCYCLOPEDIA"" WHERE (UPPER(EncyName) = :pEncyName)"
                End If

                command = connection.CreateCommand
                command.CommandText = strCmd
                AddQueryParameter(command, "pEncyName", UCase(v_strEncy))
                strEID = Convert.ToString(command.ExecuteScalar())
            End If

            ' Get XML ...
            strCmd = String.Empty
            If v_lngEncyType = LNG_ENCYTYPESQL Then
                strCmd = "SELECT XML From [XTUserEncyXML] WHERE (UserID = " + strUID + ") AND (EncyID = " + strEID + ")"
            ElseIf v_lngEncyType = LNG_ENCYTYPEORACLE Then
                strCmd = "SELECT XML From ""XTUSERENCYXML"" WHERE (UserID = " + strUID + ") AND (EncyID = " + strEID + ")"
            End If

            command = connection.CreateCommand
            command.CommandText = strCmd
            strXML = Convert.ToString(command.ExecuteScalar())

            connection.Close()
        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        End Try

        Return strXML
    End Function

    ''' <summary>
    ''' Stores v_strXML for a user and encyclopedia pair, with the same "*"-to-0 mapping as
    ''' GetEMUserEncyXML. It first selects the row to learn whether one exists, then reuses that
    ''' command for an UPDATE or an INSERT, with the XML bound as pXmlData.
    ''' </summary>
    Public Sub SetEMUserEncyXML(ByVal v_lngEncyType As Long, ByVal v_strServer As String, ByVal v_strAuthUser As String, ByVal v_strXML As String, Optional ByVal v_strUser As String = "*", Optional ByVal v_strEncy As String = "*")
        Dim util As SADUTILSLib.Utils
        util = New SADUTILSLib.Utils
        Dim sEncyName As String = util.get_ReadSetting("SA2001.ini", "SYSTEMARCHITECT", DefaultCatalogNameIni, DefaultCatalogName)
        Dim bWinSecurity As Boolean
        Dim sConnection As String = String.Empty

        SetupConnectionCommonNoProvider_ex(sConnection, v_lngEncyType, v_strServer, bWinSecurity)

        Try
            Dim connection As DbConnection
            Dim command As DbCommand
            Dim strUID, strEID, strCmd As String
            Dim rdr As DbDataReader

            strUID = String.Empty
            strEID = String.Empty
            strCmd = String.Empty

            If v_lngEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()

                strCmd = "alter session set current_schema = """ & UCase(sEncyName).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = strCmd
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                connection.ChangeDatabase(sEncyName)
            End If

            ' Get UserID ...
            If v_strUser = "*" Then
                strUID = "0"
            Else
                strCmd = ""
                If v_lngEncyType = LNG_ENCYTYPESQL Then
                    strCmd = "SELECT UserID From [User] WHERE (UPPER(UserName) = @pUserName)"
                ElseIf v_lngEncyType = LNG_ENCYTYPEORACLE Then
                    strCmd = "SELECT UserID From ""User"" WHERE (UPPER(UserName) = :pUserName)"
                End If

                command = connection.CreateCommand
                command.CommandText = strCmd
                AddQueryParameter(command, "pUserName", UCase(v_strUser))
                strUID = Convert.ToString(command.ExecuteScalar())
            End If

            ' Get EncyID ...
            If v_strEncy = "*" Then
                strEID = "0"
            Else
                strCmd = ""
                If v_lngEncyType = LNG_ENCYTYPESQL Then
                    strCmd = "SELECT EncyID From [Encyclopedia] WHERE (UPPER(EncyName) = @pEncyName)"
                ElseIf v_lngEncyType = LNG_ENCYTYPEORACLE Then
                    strCmd = "SELECT EncyID From ""ENCYCLOPEDIA"" WHERE (UPPER(EncyName) = :pEncyName)"
                End If

                command = connection.CreateCommand
                command.CommandText = strCmd
                AddQueryParameter(command, "pEncyName", UCase(v_strEncy))
                strEID = Convert.ToString(command.ExecuteScalar())
            End If

            ' Get XML object ...
            strCmd = ""
            If v_lngEncyType = LNG_ENCYTYPESQL Then
                strCmd = "SELECT XML From [XTUserEncyXML] WHERE (UserID = " + strUID + ") AND (EncyID = " + strEID + ")"
            ElseIf v_lngEncyType = LNG_ENCYTYPEORACLE Then
                strCmd = "SELECT XML From ""XTUSERENCYXML"" WHERE (UserID = " + strUID + ") AND (EncyID = " + strEID + ")"
            End If

            command = connection.CreateCommand
            command.CommandText = strCmd
            ' Only HasRows is needed from this reader; it decides between update and insert.
            rdr = command.ExecuteReader()

            ' Edit XML object based on existence ...
            If v_lngEncyType = LNG_ENCYTYPESQL Then
                If rdr.HasRows Then
                    strCmd = "UPDATE XTUserEncyXML SET XML=@pXmlData WHERE (UserID = " + strUID + ") AND (EncyID = " + strEID + ")"
                Else
                    strCmd = "INSERT INTO XTUserEncyXML (UserID, EncyID, XML) VALUES (" + strUID + ", " + strEID + ", @pXmlData)"
                End If
            ElseIf v_lngEncyType = LNG_ENCYTYPEORACLE Then
                If rdr.HasRows Then
                    strCmd = "UPDATE XTUSERENCYXML SET XML=:pXmlData WHERE (UserID = " + strUID + ") AND (EncyID = " + strEID + ")"
                Else
                    strCmd = "INSERT INTO XTUSERENCYXML (UserID, EncyID, XML) VALUES (" + strUID + ", " + strEID + ", :pXmlData)"
                End If
            End If

            ' The reader must be closed before its command and connection can run the write.
            rdr.Close()

            command.CommandText = strCmd
            ' The SELECT had no parameters, so pXmlData is the command's only parameter.
            AddQueryParameter(command, "pXmlData", v_strXML)
            command.ExecuteNonQuery()

            connection.Close()
        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads WorkspacesSchema from SAPROPERTIES. A value of 1 or 2 means workspace-enabled;
    ''' anything else, including a missing row, means not. The answer is also stored in
    ''' m_IsWSEnabled for isWSEnabled.
    ''' </summary>
    Public Function bIsWorkSpaceEncy(ByVal lEncyType As Long, ByVal sServer As String, ByVal sEncyclopedia As String, ByVal bWinSecurity As Boolean) As Boolean
        Dim command As DbCommand
        Dim sConnection As String = ""

        SetupConnectionCommonNoProvider_ex(sConnection, lEncyType, sServer, bWinSecurity)
        Dim connection As DbConnection
        Dim sQuery, sEnable As String
        Try
            If lEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()

                sQuery = "alter session set current_schema = """ & UCase(sEncyclopedia).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = sQuery
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                connection.ChangeDatabase(sEncyclopedia)
            End If
            'get the workSpaceEnabled property value to know it is a work space enabled encyclopedia 
            sQuery = ""
            If lEncyType = LNG_ENCYTYPESQL Then
                sQuery = "select value from [saproperties] where (UPPER(name) =UPPER('WorkspacesSchema'))"
            ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                sQuery = "SELECT VALUE From ""SAPROPERTIES"" WHERE (UPPER(NAME) = 'WORKSPACESSCHEMA')"
            End If
            command = connection.CreateCommand
            command.CommandText = sQuery

            sEnable = Convert.ToString(command.ExecuteScalar())
            connection.Close()
        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        End Try

        m_IsWSEnabled = False
        ' Text comparison: 1 and 2 match, while values such as 01 or a blank do not.
        If sEnable = "1" Or sEnable = "2" Then
            m_IsWSEnabled = True
        End If

        Return m_IsWSEnabled
    End Function
    'Check Schema version as win security flag for open encyclopedia string method 
    'and schema version for run report with workspace shema of encyclopedia(or user-overriden wid) 
    Public Function CheckSchemaVersion(ByVal lEncyType As Long, ByVal sServer As String, ByVal sEncyclopedia As String, ByVal bWinSecurity As Boolean) As Boolean
        ' Returns True when SAPROPERTIES SCHEMAVERSION is at least SCHEMAVERSION (10). A missing
        ' or empty value gives False. Non-numeric text makes Convert.ToInt32 throw, which is
        ' reported as ErrorOpeningCatalog.
        Dim bSchema As Boolean = False
        Dim command As DbCommand
        Dim sConnection As String = ""

        SetupConnectionCommonNoProvider_ex(sConnection, lEncyType, sServer, bWinSecurity)
        Try
            Dim connection As DbConnection
            Dim sQuery, sSchemaVer As String
            If lEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()

                sQuery = "alter session set current_schema = """ & UCase(sEncyclopedia).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = sQuery
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                connection.ChangeDatabase(sEncyclopedia)
            End If

            sQuery = ""
            If lEncyType = LNG_ENCYTYPESQL Then
                sQuery = "select value from [saproperties] where (UPPER(name) =UPPER('SCHEMAVERSION'))"
            ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                sQuery = "SELECT VALUE From ""SAPROPERTIES"" WHERE (UPPER(NAME) = 'SCHEMAVERSION')"
            End If
            command = connection.CreateCommand
            command.CommandText = sQuery

            sSchemaVer = Convert.ToString(command.ExecuteScalar())

            ' The length test comes first so AndAlso never converts an empty string.
            If Not sSchemaVer.Length <= 0 AndAlso Convert.ToInt32(sSchemaVer) >= SCHEMAVERSION Then
                bSchema = True
            End If
            connection.Close()
        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        End Try

        Return bSchema
    End Function
    ' Check Cognos Server Name
    Public Function CheckCognosServer(ByVal lEncyType As Long, ByVal sServer As String, ByVal sEncyclopedia As String, ByVal bWinSecurity As Boolean) As String
        Dim bGotFile As Boolean
        Dim strFile As String
        Dim strInternalFileName As String
        Dim objXmlDoc As System.Xml.XmlDocument
        Dim strExternalFileName As String = String.Empty
        strFile = String.Empty
        strExternalFileName = String.Empty
        strInternalFileName = "CognosServerInfo"
        objXmlDoc = New System.Xml.XmlDocument()
        ' GetTempFileName creates an empty file with a unique name. It is deleted at the end
        ' whether or not any data was written into it.
        strExternalFileName = Path.GetTempFileName()

        If Not m_bUpdater Then
            If isSalibnet() = True Then
                bGotFile = GetFile(strExternalFileName, strInternalFileName, lEncyType, sServer, sEncyclopedia, bWinSecurity)
            End If
        Else
            bGotFile = GetFile(strExternalFileName, strInternalFileName)
        End If
        If bGotFile = True Then
            strFile = "http://"
            objXmlDoc.Load(strExternalFileName)
            Dim currXMlNode As System.Xml.XmlNode = objXmlDoc.SelectSingleNode("//CognosConfigRoot/ServerName")
            strFile = strFile & currXMlNode.InnerText
            currXMlNode = objXmlDoc.SelectSingleNode("//CognosConfigRoot/PortNumber")
            strFile = strFile & ":" & currXMlNode.InnerText

        End If
        File.Delete(strExternalFileName)

        Return strFile
    End Function

    ' Check if it is a LibNet Encyclopedia 
    Private Function bIsLibnetEncy(ByVal lEncyType As Long, ByVal sServer As String, ByVal sEncyclopedia As String, ByVal bWinSecurity As Boolean) As Boolean
        ' Reads OPTIMIZEDXTREADERENABLED from SAPROPERTIES; only the exact value 1 marks the
        ' encyclopedia as Salibnet. The answer is stored in m_IsSalibnet for isSalibnet and the
        ' report paths.
        Dim command As DbCommand
        Dim sConnection As String = ""

        SetupConnectionCommonNoProvider_ex(sConnection, lEncyType, sServer, bWinSecurity)
        Dim connection As DbConnection
        Dim sQuery, sEnable As String
        Try
            If lEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()

                sQuery = "alter session set current_schema = """ & UCase(sEncyclopedia).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = sQuery
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                connection.ChangeDatabase(sEncyclopedia)
            End If
            'get the optimized reader property value to know it is a LibNet encyclopedia 
            sQuery = ""
            If lEncyType = LNG_ENCYTYPESQL Then
                sQuery = "SELECT Value From [SAProperties] WHERE (UPPER(Name) = 'OPTIMIZEDXTREADERENABLED')"
            ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                sQuery = "SELECT VALUE From ""SAPROPERTIES"" WHERE (UPPER(NAME) = 'OPTIMIZEDXTREADERENABLED')"
            End If
            command = connection.CreateCommand
            command.CommandText = sQuery

            sEnable = Convert.ToString(command.ExecuteScalar())
            connection.Close()
        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        End Try

        m_IsSalibnet = False
        If sEnable = "1" Then
            m_IsSalibnet = True
        End If

        Return m_IsSalibnet
    End Function

    ''' <summary>
    ''' Validates the arguments, prepares a fresh session folder and opens the encyclopedia in SA,
    ''' starting SA first when needed. Returns 192 for invalid arguments and 0 otherwise. A
    ''' read-only session on a Salibnet encyclopedia returns 0 before SA is started, since its
    ''' reports run through SAReportRunner. Order: guard, temp folder, workspace check, optional SA
    ''' start with license swap, connection string, optional UDL file, open, cache reset, back-end
    ''' setup.
    ''' </summary>
    Public Function OpenEncyclopediaByArgs(ByVal lEncyType As Long, ByVal sServer As String, ByVal sEncyclopedia As String, ByVal sUserName As String, ByVal sPassword As String, ByVal bWindowsSecurity As Boolean, ByVal sAuthUser As String, ByVal sAuditId As String) As Long

        Dim bWinSecurity As Boolean
        Dim strFileName As String = String.Empty
        Dim strConnection As String
        Dim sw As System.IO.StreamWriter
        Dim bWorkspaceEnabled As Boolean = False

        strConnection = String.Empty
        strFileName = String.Empty

        ' An empty or Nothing required value, or an unknown database kind, rejects the call before
        ' anything changes. User name and password are only required when bWindowsSecurity is
        ' False.
        If (lEncyType <> LNG_ENCYTYPESQL And lEncyType <> LNG_ENCYTYPEORACLE) _
            Or sServer = String.Empty Or sEncyclopedia = String.Empty Or (bWindowsSecurity = False And (sUserName = String.Empty Or sPassword = String.Empty)) _
            Or sAuthUser = String.Empty Or sAuditId = String.Empty Then
            Return 192
        End If

        ' Clearing first removes the old folder and this session's image copies; then a new guid
        ' folder is made and, under CalledFromSaxt, the default template is copied into it.
        ClearTemporaryFolder()
        SetupTemporaryFolder()

        ' This flag decides below between opening from a connection string with a workspace and
        ' the UDL or plain-string open.
        bWorkspaceEnabled = bIsWorkSpaceEncy(lEncyType, sServer, sEncyclopedia, bWinSecurity)

        If (SAApp Is Nothing) Then
            ' Sets m_IsSalibnet as a side effect; the next line reads it back through isSalibnet.
            bIsLibnetEncy(lEncyType, sServer, sEncyclopedia, bWinSecurity)
            If (Not m_bUpdater And isSalibnet()) Then
                Return 0
            End If
            ' A license taken through the tl_ path before SA existed is returned first. The same
            ' mode is then checked out again through the newly started SA.
            If (m_bLicenseCheckedOut) Then
                lCheckInSAXTLicense(m_bUpdater)
            End If
            StartSA()
            lCheckOutSAXTLicense(m_bUpdater)
        End If

        ' Builds the OLE DB string with its provider and sets bWinSecurity to True when no DB user
        ' is configured. After the next line it reads, for example, Provider=SQLOLEDB.1;Integrated
        ' Security=SSPI;Data Source=SRV;Initial Catalog=ENCY.
        SetupConnectionCommon(strConnection, lEncyType, sServer, bWinSecurity)
        strConnection += ";" + STR_ENCYTAG + sEncyclopedia
        ' Workspace-enabled encyclopedias always open from the connection string, so no UDL file
        ' is written for them.
        If Not bWorkspaceEnabled Then
            ' Write UDL file if not windows security
            If bWinSecurity Then
                ' A UDL file is the connection string placed under an [OleDb] header line and a
                ' comment line; SA opens it by path below.
                strConnection = "[OleDb]" & vbCrLf & _
                                "; " & "Everything after this line is an OLE DB initstring" & vbCrLf & _
                                strConnection

                strFileName = m_strTempOutputFolder + "tempfile.udl"

                ' Save UDL file
                Try

                    ' Written in UTF-16 and replacing any earlier tempfile.udl in the session
                    ' folder.
                    sw = New StreamWriter(strFileName, False, System.Text.Encoding.Unicode)
                    sw.Write(strConnection)
                    sw.Close()

                Catch exc As System.Exception
                    Throw New SAWrapperException(Exceptions.Errorsavingtempudlfile, exc)

                End Try
            End If
        End If

        ' Open Encyclopedia and throw an SAWrapper exception if it fails ...
        Try
            SAApp.Lexus_SetAuthUser(sAuthUser)
            SAApp.Lexus_SetAuditId(sAuditId)
            If bWinSecurity Then
                If bWorkspaceEnabled Then
                    SAApp.Lexus_OpenEncyclopediaUsingConnectionStringAndWorkspace(strConnection, WSID_XT_ENCY_ROOT)
                Else
                    SAApp.Lexus_OpenEncyclopedia(strFileName)
                    ' Even after a successful UDL or plain-string open, SA reporting the
                    ' encyclopedia as workspace-enabled makes this path fail. The exception thrown
                    ' here is caught by the first Catch below and becomes
                    ' ErrorOpeningWorkspaceEnabledEncyclopedia.
                    If IsEncyWorkspaceEnabled() = True Then
                        Throw New SAWrapperException(Exceptions.ErrorOpeningWorkspaceEnabledEncyclopedia, New SystemException)
                    End If

                End If
            Else
                If bWorkspaceEnabled Then
                    SAApp.Lexus_OpenEncyclopediaUsingConnectionStringAndWorkspace(strConnection, WSID_XT_ENCY_ROOT)
                Else
                    SAApp.Lexus_OpenEncyclopediaString(strConnection)
                    If IsEncyWorkspaceEnabled() = True Then
                        Throw New SAWrapperException(Exceptions.ErrorOpeningWorkspaceEnabledEncyclopedia, New SystemException)
                    End If
                End If

            End If
        Catch wrapException As SAException.SAWrapperException
            Throw New SAWrapperException(Exceptions.ErrorOpeningWorkspaceEnabledEncyclopedia, wrapException)
        Catch exc As System.Exception
            ' Any other failure, such as a COM error from SA, becomes ErrorOpeningEncyclopedia.
            Throw New SAWrapperException(Exceptions.ErrorOpeningEncyclopedia, exc)
        End Try

        ' Zeroes the remembered delete, edit and create answers so nothing from a previously
        ' opened encyclopedia is reused.
        m_lngLastClassThatCanBeDeleted = 0
        m_lngLastTypeThatCanBeDeleted = 0
        m_lngLastCanBeDeletedResult = False

        m_lngLastClassThatCanBeEdited = 0
        m_lngLastTypeThatCanBeEdited = 0
        m_lngLastCanBeEditedResult = False

        m_lngLastClassThatCanBeNewed = 0
        m_lngLastTypeThatCanBeNewed = 0
        m_lngLastCanBeNewedResult = False

        ' Builds the clsPartVis back end against the encyclopedia just opened. It must come after
        ' the open, and the Visualize and XT-path pass-throughs depend on it.
        SAEncy.SetPartVisBackEndObject()
        Return (0)
    End Function

    '  Open Encycloped by sending the connection string and workspaceid 
    Public Sub OpenEncyclopediaUsingConnectionStringAndWorkspace(ByVal strConnection As String, ByVal v_lngWID As Long)
        Try
            SAApp.Lexus_OpenEncyclopediaUsingConnectionStringAndWorkspace(strConnection, v_lngWID)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningEncyclopedia, exc)
        End Try
    End Sub

    ''' <summary>
    ''' Runs report text through SA's ExecuteReportString and puts the output in ReportResult.
    ''' Returns 0 on success. A COM failure returns its HRESULT and leaves ReportResult unchanged;
    ''' any other exception is thrown as Errorrunningreport.
    ''' </summary>
    Public Function RunReport(ByVal ReportData As String, ByRef ReportResult As String) As Long
        Dim ency As Encyclopedia
        ency = SAApp.Lexus_Encyclopedia
        RunReport = 0

        Dim sData As String = String.Empty
        Try
            ency.ExecuteReportString(sData, ReportData)
        Catch exc As System.Runtime.InteropServices.COMException
            RunReport = exc.ErrorCode
            Exit Function
        Catch exc1 As System.Exception
            Throw New SAWrapperException(Exceptions.Errorrunningreport, exc1)
        End Try
        ReportResult = sData

    End Function
    '  Run Report and optionally return a string which represents the location of the report to be run in SA 
    Public Function RunReport(ByRef props As SALibnetProps, ByVal ReportData As String, ByRef ReportResult As String) As String
        ' Chooses the engine by props.IsSalibnet: SAReportRunner reads the database directly using
        ' m_ConnString and this session's folders, otherwise SA runs the text. On success it
        ' returns an empty string and puts the output in ReportResult; on failure it returns an
        ' error message. Only unexpected exceptions are thrown.
        Dim ency As Encyclopedia
        Dim bSucceeded As Boolean
        Dim strHTMLFile As String
        strHTMLFile = ""
        Dim strError As String
        strError = ""

        If props.IsSalibnet Then
            Try
                ' Each run gets a new runner with every setting filled in: ReportData as report
                ' text, with the report name, file and stylesheet settings left empty.
                Dim salibnetrunner As New SALIBNET.SAReportRunner
                With salibnetrunner
                    .encyc_str_access = props.EncyName
                    .server_str_access = props.ServerName
                    .reportname_access = ""
                    .reportfile_access = ""
                    .rptText_access = ReportData
                    .swgstr_access = ""
                    .tempfolder_access = m_strTempOutputFolder
                    .user_access = props.User
                    .xslfile_access = ""
                    .LogFolder_access = m_sLog_Folder
                    .fileCache_access = m_sFileCache
                    .Debug_access = m_bDebug
                    .StrConn_access = m_ConnString
                    .wsID_access = props.WSid
                End With
                bSucceeded = salibnetrunner.RunReport(strHTMLFile, strError, props.MetadataHash)

                'Set salibnetrunner to nothing to improve performance
                salibnetrunner = Nothing
                GC.Collect()
                If bSucceeded = False Then
                    Return (strError)
                Else
                    ReportResult = strHTMLFile
                    Return ("")
                End If
            Catch exc As System.Exception
                'SAWrapperException thrown by SALibnetProperties if codebase is nothing or no configuration file in assembly
                Throw New SAReportException(exc)
            End Try
        Else
            'SAXT collaboration report run through SA 
            ency = SAApp.Lexus_Encyclopedia
            Dim sData As String
            sData = String.Empty

            Try
                ency.ExecuteReportString(sData, ReportData)
            Catch comExc As System.Runtime.InteropServices.COMException
                ' A COM error returns SA's message as the result instead of throwing.
                Return comExc.Message
            Catch exc1 As System.Exception
                Throw New SAWrapperException(Exceptions.Errorrunningreport, exc1)
            End Try
            ReportResult = sData
            Return ("")

        End If
    End Function

    'for editurl for NB suppose to run report in SA with teampspace.. salibnet need to run with default wid through sa 

    Public Function RunReport(ByRef props As SALibnetProps, ByVal ReportData As String) As String
        ' Two-argument form used by the TABULAR lookups below. With Salibnet it returns the
        ' runner's output on success, which those callers load as a file path with
        ' XmlDocument.Load, or the error text on failure. Through SA it returns the report XML
        ' text itself, which they load with LoadXml.
        Dim ency As Encyclopedia
        Dim bSucceeded As Boolean
        Dim strHTMLFile As String
        strHTMLFile = ""
        Dim strError As String
        strError = ""

        If props.IsSalibnet Then
            Try
                Dim salibnetrunner As New SALIBNET.SAReportRunner
                With salibnetrunner
                    .encyc_str_access = props.EncyName
                    .server_str_access = props.ServerName
                    .reportname_access = ""
                    .reportfile_access = ""
                    .rptText_access = ReportData
                    .swgstr_access = ""
                    .tempfolder_access = m_strTempOutputFolder
                    .user_access = props.User
                    .xslfile_access = ""
                    .LogFolder_access = m_sLog_Folder
                    .fileCache_access = m_sFileCache
                    .Debug_access = m_bDebug
                    .StrConn_access = m_ConnString
                    .wsID_access = props.WSid
                End With
                bSucceeded = salibnetrunner.RunReport(strHTMLFile, strError, props.MetadataHash)

                'Set salibnetrunner to nothing to improve performance
                salibnetrunner = Nothing
                GC.Collect()
                If bSucceeded = True Then
                    Return (strHTMLFile)
                Else
                    Return strError
                End If
            Catch exc As System.Exception
                'SAWrapperException thrown by SALibnetProperties if codebase is nothing or no configuration file in assembly
                Throw New SAReportException(exc)
            End Try
        Else
            'SAXT collaboration report run through SA 
            Dim sData As String
            sData = String.Empty
            Try
                ency = SAApp.Lexus_Encyclopedia
                ency.ExecuteReportString(sData, ReportData)
            Catch exc1 As System.Exception
                Throw New SAWrapperException(Exceptions.Errorrunningreport, exc1)
            End Try
            Return sData

        End If
    End Function

    ''' <summary>
    ''' SA-only form: runs ExecuteReportStringEx with extra defines and a stylesheet and returns
    ''' SA's output string.
    ''' </summary>
    Public Function RunReport(ByVal ReportData As String, ByVal v_strDefines As String, ByVal v_strStyleSheet As String) As String

        Dim strFile As String = String.Empty
        Dim sData As String = String.Empty


        Dim ency As Encyclopedia
        ency = SAApp.Lexus_Encyclopedia
        Try
            ency.ExecuteReportStringEx(sData, ReportData, v_strDefines, v_strStyleSheet)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Errorrunningreport, exc)
        End Try

        Return sData
    End Function

    ''' <summary>
    ''' Same engine choice as the other RunReport forms. The defines go to the runner as
    ''' swgstr_access and the stylesheet as xslfile_access; the method returns the output on success
    ''' or the error text on failure.
    ''' </summary>
    Public Function RunReport(ByRef props As SALibnetProps, ByVal ReportData As String, ByVal v_strDefines As String, ByVal v_strStyleSheet As String) As String


        Dim sData As String = String.Empty
        Dim bSucceeded As Boolean
        Dim strError As String
        strError = ""

        If props.IsSalibnet Then
            Try
                Dim salibnetrunner As New SALIBNET.SAReportRunner
                With salibnetrunner
                    .encyc_str_access = props.EncyName
                    .server_str_access = props.ServerName
                    .reportname_access = ""
                    .reportfile_access = ""
                    .rptText_access = ReportData
                    .swgstr_access = v_strDefines
                    .tempfolder_access = m_strTempOutputFolder
                    .user_access = props.User
                    .xslfile_access = v_strStyleSheet
                    .LogFolder_access = m_sLog_Folder
                    .fileCache_access = m_sFileCache
                    .Debug_access = m_bDebug
                    .StrConn_access = m_ConnString
                    .wsID_access = props.WSid
                End With
                bSucceeded = salibnetrunner.RunReport(sData, strError, props.MetadataHash)

                'Set salibnetrunner to nothing to improve performance
                salibnetrunner = Nothing
                GC.Collect()
                If bSucceeded = True Then
                    Return (sData)
                Else
                    Return (strError)
                End If
            Catch exc As System.Exception
                Throw New SAReportException(exc)
            End Try
        Else
            Dim ency As Encyclopedia
            ency = SAApp.Lexus_Encyclopedia
            Try
                ency.ExecuteReportStringEx(sData, ReportData, v_strDefines, v_strStyleSheet)
            Catch exc As System.Exception
                Throw New SAWrapperException(Exceptions.Errorrunningreport, exc)
            End Try
            Return sData
        End If
    End Function
    ' Run Report in SA and may return a string which represents the location of the report to be run in SA
    Public Function RunReport(ByRef libprops As SALibnetProps, ByVal ReportFile As String, ByVal ReportName As String, ByVal DDID As String, ByVal strStyleSheet As String) As String
        ' Runs a named report from a report file for one item, passing SWGDDID|<DDID> as the
        ' defines; DDID 42 gives SWGDDID|42. With Salibnet it returns the runner output or the
        ' error text. Through SA the report is written to temphtml42.htm in the session folder and
        ' the file's content is returned. ReportFile and strStyleSheet are relative to the report
        ' and stylesheet folders.
        Dim strHTMLFile As String
        Dim ency As Encyclopedia
        Dim sr As StreamReader
        Dim strDefines As String
        Dim strError As String
        Dim bSucceeded As Boolean

        'Need to create HTML File at an appropriate location.
        'can be something like a temp folder

        strDefines = "SWGDDID|" & DDID

        Dim strHTMLOutput As String
        strHTMLOutput = m_strTempOutputFolder & "temphtml" + DDID + ".htm"
        ' One leading backslash is dropped so the name appends cleanly to the folder: \Generic
        ' Reports.rpt becomes Generic Reports.rpt.
        If Left(ReportFile, 1) = "\" Then
            ReportFile = Mid(ReportFile, 2)
        End If
        If Left(strStyleSheet, 1) = "\" Then
            strStyleSheet = Mid(strStyleSheet, 2)
        End If

        Dim sData As String
        sData = String.Empty
        strError = String.Empty

        If libprops.IsSalibnet Then

            Try
                Dim salibnetrunner As New SALIBNET.SAReportRunner
                With salibnetrunner
                    .encyc_str_access = libprops.EncyName
                    .server_str_access = libprops.ServerName
                    .reportname_access = ReportName
                    .reportfile_access = m_strReportFolder & ReportFile
                    .rptText_access = ""
                    .swgstr_access = strDefines
                    .tempfolder_access = m_strTempOutputFolder
                    .user_access = libprops.User
                    .LogFolder_access = m_sLog_Folder
                    .xslfile_access = m_strStylesheetFolder + strStyleSheet
                    .fileCache_access = m_sFileCache
                    .Debug_access = m_bDebug
                    .StrConn_access = m_ConnString
                    .wsID_access = libprops.WSid
                End With

                'report converted for webreport and returned in strHTMLFile
                bSucceeded = salibnetrunner.RunReport(sData, strError, libprops.MetadataHash)

                'Set salibnetrunner to nothing to improve performance
                salibnetrunner = Nothing
                GC.Collect()
                If bSucceeded = True Then
                    Return (sData)
                Else
                    Return (strError)
                End If
            Catch exc As System.Exception
                'SAWrapperException thrown by SALibnetProperties if codebase is nothing or no configuration file in assembly
                Throw New SAReportException(exc)
            End Try
        Else
            'used for SAXT collaboration
            'report in SA ... generation html report and return content of html report as string
            ency = SAApp.Lexus_Encyclopedia
            ' ExecuteReport sits outside the Try, so its exceptions reach the caller unwrapped;
            ' only reading the output file is mapped to Errorgettingreportoutputfile.
            ency.ExecuteReport(strHTMLOutput, ReportName, True, m_strReportFolder & ReportFile, strDefines, m_strStylesheetFolder & strStyleSheet)
            Try
                sr = New StreamReader(strHTMLOutput)
                strHTMLFile = sr.ReadToEnd
                sr.Close()
            Catch exc As System.Exception
                Throw New SAWrapperException(Exceptions.Errorgettingreportoutputfile, exc)
            End Try

            Return (strHTMLFile)
        End If
    End Function

    'for viewer webservice

    Public Function ExecuteReportForIP(ByRef libprops As SALibnetProps, ByVal strReportFile As String, ByVal strReportName As String, ByRef strStyleSheet As String, ByVal strDDID As String) As String
        ' Runs the report for a viewer item. If the file, name or stylesheet is Nothing or empty,
        ' the template's default report is used instead. .rpt is appended to the file name, so
        ' callers pass it without an extension: Generic Reports becomes Generic Reports.rpt. A
        ' report failure returns an empty string through SA but is thrown as SAReportException
        ' with Salibnet.
        Dim strHTMLContent As String

        ' Or evaluates all of its operands, but Length is only reached in the ElseIf, which runs
        ' only when all three values are set.
        If strReportFile Is Nothing Or strReportName Is Nothing Or strStyleSheet Is Nothing Then
            ' The arguments are ByRef: GetDefaultReportForItem overwrites all three with the
            ' chosen report, and the chosen stylesheet also flows back to this method's caller.
            GetDefaultReportForItem(libprops, strReportFile, strReportName, strStyleSheet, strDDID)
        ElseIf strReportFile.Length = 0 Or strReportName.Length = 0 Or strStyleSheet.Length = 0 Then
            GetDefaultReportForItem(libprops, strReportFile, strReportName, strStyleSheet, strDDID)
        End If

        strReportFile += ".rpt"
        Try
            strHTMLContent = RunReport(libprops, strReportFile, strReportName, strDDID, strStyleSheet)

        Catch ex As System.Exception

            If Not libprops.IsSalibnet Then
                strHTMLContent = String.Empty
            Else
                Throw New SAReportException(ex)
            End If
        End Try

        Return (strHTMLContent)
    End Function

    'used for SAXT collaboration
    'Referred by report.aspx run in background 
    Public Function RunReportServeSVG(ByVal DDID As String) As String
        ' Runs the SVGOnly report of Generic Reports.rpt for the item, then reads the report's
        ' .xml output next to the .htm. It follows the first item's SASVGLink xlink:href to an SVG
        ' file in the session folder and returns its text, or an empty string when there is no
        ' link. Errors are wrapped again at each nesting level, so the outermost code is always
        ' Errorinreport.
        Dim ency As Encyclopedia
        Dim sr As StreamReader
        Dim strSVGFileName As String
        Dim strHTMLOutput As String
        Dim strSVGContent As String = String.Empty
        Dim strDefines As String
        strDefines = "SWGDDID|" & DDID

        strHTMLOutput = m_strTempOutputFolder & "temphtml" + DDID

        ency = SAApp.Lexus_Encyclopedia
        Try
            'SO Tempate Run --> Specifically pick up the svg file from a list of all the default reports when run with custom defines
            'CS Tempate Run --> Report Defined in the report set
            ency.ExecuteReport(strHTMLOutput + ".htm", "SVGOnly", True, m_strReportFolder & "Generic Reports.rpt", strDefines, m_strStylesheetFolder & "Stylesheets\Generic Definition.xsl")
            Try
                Dim currXMLDocument As New System.Xml.XmlDocument
                currXMLDocument.Load(strHTMLOutput & ".xml")
                ' Only the first SAItem's link is used; the XPath index [1] is one-based.
                Dim currXMlNode As System.Xml.XmlNode = currXMLDocument.SelectSingleNode("SAReport/SALevel/SAItem[1]/SASVGLink")
                If Not currXMlNode Is Nothing Then
                    strSVGFileName = GetXMlAttValue(currXMlNode, "xlink:href")

                    Try
                        sr = New StreamReader(m_strTempOutputFolder & strSVGFileName)
                        strSVGContent = sr.ReadToEnd
                        sr.Close()
                        Return strSVGContent
                    Catch exc As System.Exception
                        Throw New SAWrapperException(Exceptions.Errorgettingsvgfile, exc)
                    End Try
                Else
                    Return String.Empty
                End If

            Catch exc As System.Exception
                Throw New SAWrapperException(Exceptions.Errorgettingsvgreportfile, exc)
            End Try
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Errorinreport, exc)
        End Try
    End Function
    'Used by viewer 
    '//Get HTML content from report

    Public Function GetAndProcessSVGForDiagram(ByRef libprops As SALibnetProps, ByVal strDDID As String, ByRef strAssemblyFilePath As String) As String
        ' Produces diagram SVG for the viewer. With Salibnet it runs Diagram Detail through
        ' SAReportRunner and returns the runner's XML file path without transforming it. Through
        ' SA it runs the same report to temphtml<DDID>.htm, loads the matching .xml, transforms it
        ' with rendersvg v5.xsl from the application folder and returns the SVG markup.
        ' strAssemblyFilePath returns the active template path to the caller.
        Dim ency As Encyclopedia

        Dim strDefines As String
        Dim strXSLFileName As String
        Dim strXMLFileName As String
        Dim strHTMLOutput As String
        Dim strParentFolder As String
        Dim strResult As String
        Dim strXpath As String
        Dim strIPFolderPath As String
        Dim strError As String
        Dim axResult As Boolean

        strXpath = "//image"
        strIPFolderPath = "TempImage/"
        strResult = String.Empty
        strParentFolder = System.AppDomain.CurrentDomain.BaseDirectory

        strXSLFileName = Path.Combine(strParentFolder, STR_RENDER_SVG_NAME)
        ' Template folder plus the active template name, e.g. ...Templates/Enterprise
        ' Architecture.xml; it is also passed to the stylesheet.
        strAssemblyFilePath = m_strTemplateFolder & m_strCurrentTemplateFile
        strDefines = "SWGDDID|" & strDDID
        strHTMLOutput = m_strTempOutputFolder & "temphtml" + strDDID
        Dim strTempFolderPath As String = m_strTempOutputFolder

        Try
            If libprops.IsSalibnet Then
                'File path for the xml file converted during SALIBNET....will be passed to the renderSVG.xsl
                strXMLFileName = ""
                strError = ""

                Dim salibnetrunner As New SALIBNET.SAReportRunner
                With salibnetrunner
                    .encyc_str_access = libprops.EncyName
                    .server_str_access = libprops.ServerName
                    .reportname_access = "Diagram Detail"
                    .reportfile_access = m_strReportFolder & "Generic Reports.rpt"
                    .rptText_access = ""
                    .swgstr_access = strDefines
                    .tempfolder_access = m_strTempOutputFolder
                    .user_access = libprops.User
                    .LogFolder_access = m_sLog_Folder
                    .xslfile_access = m_strStylesheetFolder & "Stylesheets\Generic Definition.xsl"
                    .fileCache_access = m_sFileCache
                    .Debug_access = m_bDebug
                    .StrConn_access = m_ConnString
                    .wsID_access = libprops.WSid
                End With
                axResult = salibnetrunner.RunReport(strXMLFileName, strError, libprops.MetadataHash)

                'Set salibnetrunner to nothing to improve performance
                salibnetrunner = Nothing
                GC.Collect()
                If axResult = False Then
                    ' A failed runner becomes SAReportException, which the outer Catch wraps as
                    ' ErrorrunningDiagramDetailreport.
                    Throw New SAReportException(strError)
                End If
            Else
                ' SAXT collaboration
                ency = SAApp.Lexus_Encyclopedia

                '//Get SVG Diagram
                'SO Tempate Run --> Specifically pick up the svg file from a list of all the default reports
                'CS Tempate Run --> Report Defined in the report set

                ency.ExecuteReport(strHTMLOutput + ".htm", "Diagram Detail", True, m_strReportFolder & "Generic Reports.rpt", strDefines, m_strStylesheetFolder & "Stylesheets\Generic Definition.xsl")
                strXMLFileName = strHTMLOutput + ".xml"
            End If

            ' Salibnet stops here and returns the XML path; the transform below only runs on SA
            ' output.
            If libprops.IsSalibnet Then
                strResult = strXMLFileName

                Return (strResult)
            End If

            Dim readerDiagramXML As New System.Xml.XmlDocument
            Dim writerSVG As New System.Xml.XmlDocument

            Try
                readerDiagramXML.Load(strXMLFileName)

                Dim argDiagTypeXML As XsltArgumentList
                argDiagTypeXML = New XsltArgumentList
                ' The stylesheet receives the active template path as its AssemblyFilePath
                ' parameter.
                argDiagTypeXML.AddParam("AssemblyFilePath", String.Empty, strAssemblyFilePath)
                Dim navDiagramXML As XPathNavigator = readerDiagramXML.CreateNavigator()

                Dim xrlResolver As New XmlUrlResolver
                Dim nc As New System.Net.NetworkCredential("yourusername", _
                                                            "yourpassword", "yourdomain")
                xrlResolver.Credentials = nc

                Dim trTransform As New System.Xml.Xsl.XslTransform

                'load XSLT stylesheet
                trTransform.Load(strXSLFileName)

                'do the transform
                Try
                    Dim axList As XmlReader
                    ' Transform with a navigator, an argument list and a resolver returns an
                    ' XmlReader over the result, which writerSVG loads next.
                    axList = trTransform.Transform(navDiagramXML, argDiagTypeXML, xrlResolver)
                    writerSVG.Load(axList)

                    If (m_enumInvocation = InvocationCall.CalledFromSaxt) Then
                        ' check the folder 'IP/TempImage' directory is exists or not '
                        If System.IO.Directory.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, STR_TEMPIMAGE_FOLDER)) Then
                            Dim imageList As XmlNodeList
                            imageList = writerSVG.SelectNodes(strXpath)

                            If imageList IsNot Nothing Then
                                If imageList.Count > 0 Then
                                    Dim strImgPath As String = ""
                                    'Create session wise image for distinct user
                                    For Each strImgPath In System.IO.Directory.GetFiles(strTempFolderPath, "*.jpg")
                                        Try
                                            System.IO.File.Copy(strImgPath, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IP/TempImage/" & m_sSessionId & "_" & System.IO.Path.GetFileName(strImgPath)), True)
                                        Catch exp As System.Exception
                                        End Try
                                    Next
                                    'get attribute value and append unique id to it thus that we are not dependent on base directory
                                    For Each node As System.Xml.XmlElement In imageList
                                        ' Prefixes each href with TempImage/ and the session id so
                                        ' it names the copy made above; pump.jpg with session S1
                                        ' becomes TempImage/S1_pump.jpg. ClearTemporaryFolder
                                        ' later deletes these copies by the session id in their
                                        ' names.
                                        node.Attributes.GetNamedItem("xlink:href").Value = strIPFolderPath & m_sSessionId & "_" & node.Attributes.GetNamedItem("xlink:href").Value
                                    Next
                                End If
                            End If
                        End If
                    End If
                    ' InnerXml of the document is the serialised SVG markup.
                    Return (writerSVG.InnerXml)
                Catch exc As System.Exception
                    Throw New SAWrapperException(Exceptions.ErrorrunningSVGtransform, exc)
                End Try
            Catch exc As System.Exception
                Throw New SAWrapperException(Exceptions.ErrorsettingupSVGtransform, exc)
            End Try

        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorrunningDiagramDetailreport, exc)
        End Try

    End Function
    'Returns the Template XML in string format
    Public Function GetTemplateXML(ByVal strTemplateName As String) As String
        ' Loads the named template through GetTemplatePath, so a name outside the template folder
        ' throws ArgumentException, and returns the re-serialised XML.
        Dim strTemplatePath As String = GetTemplatePath(strTemplateName)
        Dim xmldom As System.Xml.XmlDocument
        xmldom = New System.Xml.XmlDocument
        xmldom.Load(strTemplatePath)
        Return xmldom.OuterXml
    End Function

    'Returns the path of a template file, which must lie inside the template folder
    Private Function GetTemplatePath(ByVal strTemplateName As String) As String
        ' Resolves both the folder and the joined path to absolute form and requires the path to
        ' start with the folder plus a separator, ignoring case. A.xml is accepted, while
        ' ..\..\x.xml resolves outside the folder and throws ArgumentException. The joined path is
        ' returned unresolved.
        Dim strPath As String = m_strTemplateFolder & strTemplateName
        Dim strBase As String = m_strTemplateFolder
        ' With no template folder set, the current directory serves as the base.
        If String.IsNullOrEmpty(strBase) Then
            strBase = "."
        End If
        Dim strFullBase As String = System.IO.Path.GetFullPath(strBase)
        ' The trailing separator stops a sibling folder such as Templates2 from passing as inside
        ' Templates.
        If Not strFullBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            strFullBase = strFullBase & System.IO.Path.DirectorySeparatorChar.ToString()
        End If
        Dim strFullPath As String = System.IO.Path.GetFullPath(strPath)
        If Not strFullPath.StartsWith(strFullBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Template name is outside the template folder.", "strTemplateName")
        End If
        Return strPath
    End Function

    'To return the default report name, file name, and XSL File Name for a given diagramType  
    Private Sub GetDefaultReportForItem(ByRef libprops As SALibnetProps, ByRef strReportFile As String, ByRef strReportName As String, ByRef strStyleSheet As String, ByVal strDDID As String)
        ' Picks the report file, name and stylesheet in three steps. First, a DefaultType entry in
        ' the active template matching the item's class and type. Second, the first DefaultClass
        ' entry for the class. Third, a built-in Generic Reports choice by class. The first two
        ' steps only run when GetTypeNumber finds the item, and XML errors there are ignored,
        ' keeping the earlier values.
        Dim xmlDOM As New System.Xml.XmlDocument
        Dim strClass, strType, strXPath As String
        strClass = String.Empty
        strType = String.Empty
        Dim strDefaultTemplateXML As String = GetTemplateXML(m_strCurrentTemplateFile)

        If GetTypeNumber(libprops, strDDID, strType, strClass) Then

            Try
                xmlDOM.LoadXml(strDefaultTemplateXML)
                'First search the default types
                strXPath = "//Assembly/DefaultType/SAEntity[@SAClass='" + strClass & "'][@SAType='" & strType & "']"
                Dim currXMlNode As System.Xml.XmlNode = xmlDOM.SelectSingleNode(strXPath)
                If Not currXMlNode Is Nothing Then
                    'First option found - look at default type
                    strReportFile = GetXMlAttValue(currXMlNode, "ChildReportFile")
                    strReportName = GetXMlAttValue(currXMlNode, "ChildReportName")
                    strStyleSheet = GetXMlAttValue(currXMlNode, "StyleSheet")

                Else
                    '2nd option - find report for first type which is not the same as default type (or item type)
                    strXPath = "//Assembly/DefaultClass/SAEntity[@SAClass='" + strClass & "'][1]"
                    currXMlNode = xmlDOM.SelectSingleNode(strXPath)
                    If Not currXMlNode Is Nothing Then
                        'First option found - look at default type
                        strReportFile = GetXMlAttValue(currXMlNode, "ChildReportFile")
                        strReportName = GetXMlAttValue(currXMlNode, "ChildReportName")
                        strStyleSheet = GetXMlAttValue(currXMlNode, "StyleSheet")
                    End If
                End If
            Catch eException As System.Exception
            End Try
        End If


        'third option(none found) - always produce defn report.
        If strReportName = "No Report" Or strReportName = String.Empty Then
            ' Val of an empty or unknown class is 0, so an item whose type lookup failed gets the
            ' Symbol Report. A template value of No Report is also replaced by this step.
            If Val(strClass) = CLASS_DEFINITION Then
                strReportFile = "Generic Reports"
                strReportName = "Definition Report"
                strStyleSheet = "Stylesheets\Generic Definition.xsl"
            ElseIf Val(strClass) = CLASS_DIAGRAM Then
                strReportFile = "Generic Reports"
                strReportName = "Diagram Report"
                strStyleSheet = "Stylesheets\diagrams.xsl"
            Else
                strReportFile = "Generic Reports"
                strReportName = "Symbol Report"
                strStyleSheet = "Stylesheets\Generic Definition.xsl"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs a TABULAR query that selects the item by Identity and reads Type and Class from the
    ''' first SAItem of the result. Returns False when no item comes back. A missing attribute gives
    ''' an empty string rather than False, because GetXMlAttValue never throws.
    ''' </summary>
    Private Function GetTypeNumber(ByRef libprops As SALibnetProps, ByVal strDDID As String, ByRef strType As String, ByRef strClass As String) As Boolean
        Dim CurrentNode As System.Xml.XmlNode
        Dim strReportResult As String
        Dim strClassNumQuery As String
        Dim bFound As Boolean

        ' strDDID is placed in the query text; 42 gives TABULAR 1 { SELECT Name WHERE "Identity" =
        ' 42 }.
        strClassNumQuery = "TABULAR 1 { SELECT Name WHERE ""Identity"" = " & strDDID & " }"

        strReportResult = RunReport(libprops, strClassNumQuery)

        Dim currXMLDocument As New System.Xml.XmlDocument
        ' A Salibnet result is a file path to load, while an SA result is XML text.
        If libprops.IsSalibnet Then
            currXMLDocument.Load(strReportResult)
        Else
            currXMLDocument.LoadXml(strReportResult)
        End If
        'Now we have an xmlDOM loaded with the query information, all conversions from libnet to SAXT XML take place in the config file (RenderSVG).
        'Now Get Values from XML
        CurrentNode = currXMLDocument.SelectSingleNode("SAReport/SALevel/SAItem[1]")
        If Not CurrentNode Is Nothing Then
            Try
                strType = GetXMlAttValue(CurrentNode, "Type")
                strClass = GetXMlAttValue(CurrentNode, "Class") '//End Class Query
                bFound = True
            Catch exc As System.Exception
                bFound = False
            End Try
        End If

        Return bFound
    End Function


    ''' <summary>
    ''' Same TABULAR identity lookup as GetTypeNumber, returning Name and Type of the first item.
    ''' The outputs keep their passed-in values when nothing is found.
    ''' </summary>
    Public Sub GetDiagramName(ByRef libprops As SALibnetProps, ByVal strDDID As String, ByRef diagramName As String, ByRef diagramType As String)
        Dim CurrentNode As System.Xml.XmlNode
        Dim strDiagramNameQuery As String
        Dim strReportResult As String

        strDiagramNameQuery = "TABULAR 1 { SELECT Name WHERE ""Identity"" = " & strDDID & " }"

        strReportResult = RunReport(libprops, strDiagramNameQuery)

        Dim currXMLDocument As New System.Xml.XmlDocument
        If libprops.IsSalibnet Then
            currXMLDocument.Load(strReportResult)
        Else
            currXMLDocument.LoadXml(strReportResult)
        End If
        'Now we have an xmlDOM loaded with the query information, all conversions from libnet to SAXT XML take place in the config file (RenderSVG).
        'Now Get Values from XML
        CurrentNode = currXMLDocument.SelectSingleNode("SAReport/SALevel/SAItem[1]")
        If Not CurrentNode Is Nothing Then
            diagramName = GetXMlAttValue(CurrentNode, "Name")
            diagramType = GetXMlAttValue(CurrentNode, "Type")
        End If
    End Sub

    ''' <summary>
    ''' Same lookup and result handling as GetDiagramName.
    ''' </summary>
    Public Sub GetDefinitionName(ByRef libprops As SALibnetProps, ByVal strDDID As String, ByRef definitionName As String, ByRef definitionType As String)
        Dim CurrentNode As System.Xml.XmlNode
        Dim strDefinitionNameQuery As String
        Dim strReportResult As String

        strDefinitionNameQuery = "TABULAR 1 { SELECT Name WHERE ""Identity"" = " & strDDID & " }"

        strReportResult = RunReport(libprops, strDefinitionNameQuery)

        Dim currXMLDocument As New System.Xml.XmlDocument
        If libprops.IsSalibnet Then
            currXMLDocument.Load(strReportResult)
        Else
            currXMLDocument.LoadXml(strReportResult)
        End If
        ' Now we have an xmlDOM loaded with the query information, all conversions from libnet to SAXT XML take place in the config file (RenderSVG).
        'Now Get Values from XML
        CurrentNode = currXMLDocument.SelectSingleNode("SAReport/SALevel/SAItem[1]")
        If Not CurrentNode Is Nothing Then
            definitionName = GetXMlAttValue(CurrentNode, "Name")
            definitionType = GetXMlAttValue(CurrentNode, "Type")
        End If
    End Sub

    ''' <summary>
    ''' Queries the diagrams that the symbol expands to and adds each result's DDID to colDDID,
    ''' keyed by the DDID itself. A failed query is swallowed and adds nothing. Collection.Add
    ''' raises an error for a key already present, and nothing here catches that error.
    ''' </summary>
    Public Sub GetChildDiagramsDDIDForSymbolId(ByRef libprops As SALibnetProps, ByVal strDDID As String, ByRef colDDID As Collection)
        Dim strChildDiagramDDIDQuery As String
        Dim xmlDOM As System.Xml.XmlDocument
        Dim currXMLNodeList As System.Xml.XmlNodeList
        Dim currXMLNode As System.Xml.XmlNode
        Dim strChildDiagramDDID As String
        Dim tempStr As String = ""

        strChildDiagramDDIDQuery = "TABULAR 1 {  WHERE ""Identity"" = " & strDDID & " WHERE Class = Symbol Join WHERE RELATION = ""expands to"" Join SELECT ""Identity""  }"
        Try
            tempStr = RunReport(libprops, strChildDiagramDDIDQuery)
        Catch exc As System.Exception
        End Try
        If tempStr <> "" Then

            xmlDOM = New System.Xml.XmlDocument
            If libprops.IsSalibnet Then
                xmlDOM.Load(tempStr)
            Else
                xmlDOM.LoadXml(tempStr)
            End If

            'Now we have an xmlDOM loaded with the query information, all conversions from libnet to SAXT XML take place in the config file (RenderSVG).
            'Now Get Values from XML
            currXMLNodeList = xmlDOM.SelectNodes("//SAItem")

            For Each currXMLNode In currXMLNodeList
                If Not currXMLNode Is Nothing Then
                    strChildDiagramDDID = GetXMlAttValue(currXMLNode, "DDID")
                    colDDID.Add(strChildDiagramDDID, strChildDiagramDDID)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each item reached from strDDID through the relation numbers in the query, finds the
    ''' diagram that contains it through GetDiagramNameForSymbolId and adds that diagram's DDID to
    ''' colOmitDDIDs when it is not already there.
    ''' </summary>
    Public Sub GetGreatParents(ByRef libprops As SALibnetProps, ByVal strDDID As String, ByRef colOmitDDIDs As Collection)
        Dim strChildDiagramDDIDQuery As String
        Dim xmlDOM As System.Xml.XmlDocument
        Dim currXMLNodeList As System.Xml.XmlNodeList
        Dim currXMLNode As System.Xml.XmlNode
        Dim strChildDiagramDDID As String
        Dim diagramName As String = ""
        Dim diagramDDID As String = ""
        Dim diagramType As String = ""
        Dim tempStr As String = ""
        strChildDiagramDDIDQuery = "TABULAR 1 {  WHERE ""Identity"" = " & strDDID & " Join WHERE ""RELATION NUMBER"" = 3,5 Join SELECT ""Identity""  }"
        Try
            tempStr = RunReport(libprops, strChildDiagramDDIDQuery)
        Catch exc As System.Exception
        End Try
        If tempStr <> "" Then
            xmlDOM = New System.Xml.XmlDocument
            If libprops.IsSalibnet Then
                xmlDOM.Load(tempStr)
            Else
                xmlDOM.LoadXml(tempStr)
            End If

            'Now we have an xmlDOM loaded with the query information, all conversions from libnet to SAXT XML take place in the config file (RenderSVG).
            'Now Get Values from XML
            currXMLNodeList = xmlDOM.SelectNodes("//SAItem")

            For Each currXMLNode In currXMLNodeList
                If Not currXMLNode Is Nothing Then
                    strChildDiagramDDID = GetXMlAttValue(currXMLNode, "DDID")
                    GetDiagramNameForSymbolId(libprops, strChildDiagramDDID, diagramName, diagramDDID, diagramType)
                    If colOmitDDIDs.Contains(diagramDDID) = False Then
                        colOmitDDIDs.Add(diagramDDID, diagramDDID)
                    End If

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Collects the diagram DDIDs to leave out for a symbol: the diagram containing it, its child
    ''' diagrams, then the containing diagrams GetGreatParents finds for each collected DDID.
    ''' diagramName, diagramDDID and diagramType return the symbol's own diagram.
    ''' </summary>
    Public Sub GetOmitDDIDs(ByRef libprops As SALibnetProps, ByVal strDDID As String, ByRef diagramName As String, ByRef diagramDDID As String, ByRef diagramType As String, ByRef colOmitDDIDs As Collection)
        GetDiagramNameForSymbolId(libprops, strDDID, diagramName, diagramDDID, diagramType)
        ' Resume Next ignores the duplicate-key error when the diagram is already in the
        ' collection.
        On Error Resume Next
        colOmitDDIDs.Add(diagramDDID, diagramDDID)
        On Error GoTo 0

        'Get Child Diagrams for symbol
        GetChildDiagramsDDIDForSymbolId(libprops, strDDID, colOmitDDIDs)

        Dim currDDID As String
        Dim eachDDID As Object
        For Each eachDDID In colOmitDDIDs
            currDDID = CType(eachDDID, String)
            GetGreatParents(libprops, currDDID, colOmitDDIDs)
        Next eachDDID
    End Sub

    ''' <summary>
    ''' Finds the diagram that contains the symbol and returns its name, DDID and type from the
    ''' first result item. The outputs are unchanged when there is no such diagram.
    ''' </summary>
    Public Sub GetDiagramNameForSymbolId(ByRef libprops As SALibnetProps, ByVal strDDID As String, ByRef diagramName As String, ByRef diagramDDID As String, ByRef diagramType As String)
        Dim CurrentNode As System.Xml.XmlNode
        Dim strDiagramNameQuery As String
        Dim strReportResult As String

        strDiagramNameQuery = "TABULAR 1 { SELECT ""Name"", ""Identity"" WHERE Class = Diagram Join WHERE RELATION = ""contains"" Join WHERE Class = Symbol WHERE ""Identity"" = " & strDDID & " }"

        strReportResult = RunReport(libprops, strDiagramNameQuery)

        Dim currXMLDocument As New System.Xml.XmlDocument
        If libprops.IsSalibnet Then
            currXMLDocument.Load(strReportResult)
        Else
            currXMLDocument.LoadXml(strReportResult)
        End If
        'Now Get Values from XML
        CurrentNode = currXMLDocument.SelectSingleNode("SAReport/SALevel/SAItem[1]")

        If Not CurrentNode Is Nothing Then
            diagramName = GetXMlAttValue(CurrentNode, "Name")
            diagramDDID = GetXMlAttValue(CurrentNode, "DDID")
            diagramType = GetXMlAttValue(CurrentNode, "Type")
        End If
    End Sub

    'Helper function that returns the value of a given Node Attrib.
    Private Function GetXMlAttValue(ByVal xnodElement As System.Xml.XmlNode, ByVal strAttname As String) As String
        ' Returns an empty string for a missing attribute or a Nothing node, since both raise
        ' NullReferenceException inside the Try. Attributes are looked up by qualified name, e.g.
        ' xlink:href.
        Try
            Dim xatElement As System.Xml.XmlAttribute
            xatElement = xnodElement.Attributes(strAttname)
            Return xatElement.Value
        Catch exc As System.Exception
            Return String.Empty
        End Try
    End Function
    ' Return the list of diagram that can be newed
    Public Function DiagramsThatCanBeNewed() As String
        Return SAEncy.DiagramsThatCanBeNewed()
    End Function

    ' Create a new definition and return the Definitions ddid 
    Public Function CreateDefinition(ByVal SAType As Long, ByVal strName As String) As Long
        ' Creates and saves a definition and returns its ddid, or 0 when CreateDefinition returns
        ' Nothing. COM errors become Errorcreatingdefinition. The COM reference is released right
        ' after the ddid is read.
        Dim lngResult As Integer = 0
        Dim objDefinition As Definition
        Try
            objDefinition = SAApp.Lexus_Encyclopedia.CreateDefinition(strName, SAType)
        Catch exc As System.Runtime.InteropServices.COMException
            Throw New SAWrapperException(Exceptions.Errorcreatingdefinition, exc)
        End Try

        If Not objDefinition Is Nothing Then
            objDefinition.Save()
            lngResult = objDefinition.ddId

            System.Runtime.InteropServices.Marshal.ReleaseComObject(objDefinition)
            objDefinition = Nothing
        End If

        Return lngResult
    End Function

    'Create A new Definition given a definition type, definition name and some data Property name/Value pairs 
    Public Function CreateDefinitionWithProps(ByVal SAType As Long, ByVal strName As String, ByVal strData As String) As Long
        Dim lngResult As Integer = 0
        Dim objDefinition As Definition
        Try
            objDefinition = SAApp.Lexus_Encyclopedia.CreateDefinition(strName, SAType)
        Catch exc As System.Runtime.InteropServices.COMException
            Throw New SAWrapperException(Exceptions.Errorcreatingdefinition, exc)
        End Try

        If Not objDefinition Is Nothing Then
            ' With empty strData the definition's ddid is returned without any Save call here.
            If Not strData = "" Then
                objDefinition.SetDataAsXML(strData)
                objDefinition.Save()
            End If
            lngResult = objDefinition.ddId

            System.Runtime.InteropServices.Marshal.ReleaseComObject(objDefinition)
            objDefinition = Nothing
        End If

        Return lngResult
    End Function

    '  Create a new diagram returning the diagrams ddid 
    Public Function CreateDiagram(ByVal strName As String, ByVal saType As Long) As Long
        Return SAEncy.CreateDiagram(strName, saType)
    End Function

    ''' <summary>
    ''' Adds a relation of saType between the two ddids through the isaimf interface and returns
    ''' SA's code, or 0 when the interface is unavailable.
    ''' </summary>
    Function CreateChildDiagram(ByVal saType As Integer, ByVal saDDID1 As Integer, ByVal saDDID2 As Integer) As Long
        Dim objSAImf As SA2001.ISAImf
        Dim RetVal As Long
        objSAImf = SAApp.Lexus_Interface("isaimf")
        If Not (objSAImf Is Nothing) Then
            RetVal = objSAImf.SAAddRelation(saType, saDDID1, saDDID2)
            CreateChildDiagram = RetVal
        End If
    End Function

    ''' <summary>
    ''' Removes that relation through the same interface; returns 0 when the interface is
    ''' unavailable.
    ''' </summary>
    Function DetachChildDiagram(ByVal saType As Integer, ByVal saDDID1 As Integer, ByVal saDDID2 As Integer) As Long
        Dim objSAImf As SA2001.ISAImf
        Dim RetVal As Long
        objSAImf = SAApp.Lexus_Interface("isaimf")
        If Not (objSAImf Is Nothing) Then
            RetVal = objSAImf.SADeleteRelation(saType, saDDID1, saDDID2)
            DetachChildDiagram = RetVal
        End If
    End Function
    ''' <summary>
    ''' Empty when SA has not been started.
    ''' </summary>
    Function GetSQLServerList() As String
        Dim strList As String = String.Empty
        If Not SAApp Is Nothing Then
            strList = SAApp.Lexus_GetSQLServerList()
        End If
        Return strList
    End Function

    '  Given a definitions name and SAClass return the Definitions DDID 
    Public Function GetDefinitionIDByKeyedName(ByVal keyedName As String, ByVal minorType As Integer) As Long
        Dim ddid As Integer = 0
        Try
            ' Any lookup failure, whatever its cause, is reported as
            ' Failedtoopenobjectpossiblybecauseitislocked.
            ddid = SAEncy.FindDefinition(keyedName, minorType)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobjectpossiblybecauseitislocked, exc)
        End Try
        Return ddid
    End Function


    '  Given a ddid, returns the XML definition of the object - used by SAXT components
    Public Function GetXMLForItem(ByVal ddId As Long) As String
        ' Unlocked read: GetObject returns the cached wrapper if there is one, otherwise builds a
        ' wrapper that is not added to SAObjects.
        Dim objSA As SAObject
        Try
            objSA = GetObject(ddId, False, False, False)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobject, exc)
        End Try
        Return objSA.XML
    End Function

    ' Given a ddid, get a lock on the item , returning the items XML 
    Public Function GetDataLockForItem(ByVal ddId As Long) As String
        ' Locking read: GetObject refuses a ddid already in SAObjects, which this method reports
        ' as Failedtoopenobjectpossiblybecauseitislocked, and caches the new wrapper. The
        ' wrapper's own Lock flag is not set. Release it with UnlockForItem, UpdateUnlockForItem
        ' or ReleaseObject.
        Dim objSA As SAObject
        Try
            objSA = GetObject(ddId, True, False, True)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobjectpossiblybecauseitislocked, exc)
        End Try
        Return objSA.XML
    End Function

    ' Pass the diagrams ddid to lock the diagram for write
    Public Sub GetLockForDiagram(ByVal ddId As Long)
        ' Looks only in the diagram cache, so the diagram must have been loaded first, e.g. by
        ' GetDiagramLockForItem. A missing diagram throws Failedtogetdiagramobject, which the
        ' Catch rewraps as Failedtoopenobjectpossiblybecauseitislocked. A second Lock throws
        ' DiagramPropertiesLocked until ReleaseDiagramProperties clears the flag.
        Dim objSADiag As SADiagramObject
        Try
            objSADiag = GetDiagramObject(ddId, True)

            If objSADiag Is Nothing Then
                Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
            End If
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobjectpossiblybecauseitislocked, exc)
        End Try
        objSADiag.Lock()
    End Sub

    '  pass the ddid of a definition and lock it for read/write.  Important to release it once you are finished 

    Public Sub GetLockForDefinition(ByVal ddId As Long)
        ' Loads and caches the definition, refusing one already in SAObjects, then sets its lock
        ' flag. Pair it with ReleaseObject or UnlockForItem to remove the definition from the
        ' cache.
        Dim objSA As SAObject
        Try
            objSA = GetObject(ddId, True, False, True)

            If objSA Is Nothing Then
                Throw New SAWrapperException(Exceptions.Failedtogetdefinitionobject)
            End If
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobjectpossiblybecauseitislocked, exc)
        End Try

        objSA.Lock()
    End Sub

    ''' <summary>
    ''' Works only on a definition already cached by a locking call. It saves Data into the
    ''' definition, then releases the COM object and edit session and removes the entry from
    ''' SAObjects. A ddid that is not cached fails as Failedtofindobjectinlockedobjectcollection.
    ''' </summary>
    Public Function UpdateUnlockForItem(ByVal ddId As Long, ByVal Data As String) As Boolean
        'object is in locked object collection so will be unlocked.. so a new connection will be made 
        Try
            Dim objSA As SAObject
            objSA = GetObject(ddId, True, True, False)
            objSA.UpdateData(Data)
            objSA = Nothing
            ReleaseObject(ddId)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtofindobjectinlockedobjectcollection, exc)
        End Try
        Return True
    End Function

    'Pass the ddid of the object to unlock the object in the encyclopedia
    Public Function UnlockForItem(ByVal ddId As Long, ByVal Data As String) As Boolean
        'object is in locked object collection so will be unlocked.. so a new connection will be made 
        Try
            ' Releases the cached definition without saving anything.
            Dim objSA As SAObject
            objSA = GetObject(ddId, True, True, False)
            objSA = Nothing
            ReleaseObject(ddId)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtofindobjectinlockedobjectcollection, exc)
        End Try
        Return True
    End Function

    'Pass the DDID of a locked object and the data as XML to update the object ... NOT unlock !!!
    Public Function UpdateDataForItem(ByVal ddId As Long, ByVal Data As String) As Boolean
        'object is in locked object collection so will be unlocked.. so a new connection will be made 
        Try
            ' Saves into the cached definition and leaves it cached.
            Dim objSA As SAObject
            objSA = GetObject(ddId, True, True, False)
            objSA.UpdateData(Data)
            objSA = Nothing
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtofindobjectinlockedobjectcollection, exc)
        End Try
        Return True
    End Function

    '  Given a ddid and XML Update the items data - This validates (much less than our version validation does) the input data against the DIA "Schema" 
    Function ValidateUpdateDataByID(ByVal ddId As Long, ByVal strName As String, ByVal strXML As String, ByRef strXMLOutput As String, ByVal cbXMLMax As Integer) As Long
        ' Validates strXML against the item's class and type through SA, using the cached
        ' wrapper's edit handle, and returns SA's code. Output XML of up to cbXMLMax comes back in
        ' strXMLOutput. The item must have been cached by a locking call.
        Dim retVal As Long = -1
        Try
            Dim objSA As SAObject
            objSA = GetObject(ddId, False, True, False)
            retVal = SAApp.Lexus_ValidateXMLAttribBufferAndMaybeSaveObject(ddId, objSA.SAClass, objSA.SAType, strName, objSA.saEditHandle, strXML, strXMLOutput, cbXMLMax, 1)
            objSA = Nothing
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtofindobjectinlockedobjectcollection, exc)
        End Try
        Return retVal
    End Function

    ' Get Choice Based on DDID
    Function ChoicesButton(ByVal ddId As Long, ByVal diagddId As Long, ByVal strXML As String, ByVal strName As String, ByVal SAClass As Long, ByVal SAType As Long, ByVal strPropName As String, ByVal strRestrictList As String, ByRef strXMLOutput As String, ByVal cbMaxXML As Integer) As Long
        ' Asks SA for the choice list of strPropName as XML. ddId 0 uses the SAType passed in.
        ' Otherwise the type comes from the cached definition or the cached diagram, or, for a
        ' symbol, from its diagram diagddId. Any non-zero return clears strXMLOutput.
        Dim objSADiag As SADiagramObject = Nothing
        ChoicesButton = -1
        ' Get Symbol Type If a symbol is selected
        Dim symType As Long = 0
        Try
            Dim objSA As SAObject
            If ddId = 0 Then
                ChoicesButton = SAApp.Lexus_GetChoicesListAsXML(ddId, SAClass, SAType, strXML, strName, strPropName, strRestrictList, strXMLOutput, cbMaxXML)
                If ChoicesButton = 0 Then
                    Exit Function
                Else
                    strXMLOutput = String.Empty
                    Exit Function
                End If


            ElseIf SAClass = CLASS_DEFINITION Then
                objSA = GetObject(ddId, False, True, False)
                If Not objSA Is Nothing Then
                    symType = objSA.SAType
                End If

            ElseIf SAClass = CLASS_DIAGRAM Then
                objSADiag = GetDiagramObject(ddId, True)
                If Not objSADiag Is Nothing Then
                    symType = objSADiag.SAType
                End If
            ElseIf SAClass = CLASS_SYMBOL Then

                objSADiag = GetDiagramObject(diagddId, True)
                If Not objSADiag Is Nothing Then
                    symType = objSADiag.GetSymbolType(ddId)
                    ' A negative symbol id is sent to SA as 0.
                    If ddId < 0 Then
                        ddId = 0
                    End If
                End If

            End If
            ChoicesButton = SAApp.Lexus_GetChoicesListAsXML(ddId, SAClass, symType, strXML, strName, strPropName, strRestrictList, strXMLOutput, cbMaxXML)
            If ChoicesButton <> 0 Then
                strXMLOutput = String.Empty
            End If
            objSA = Nothing
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtofindobjectinlockedobjectcollection, exc)
        End Try
    End Function

    'Given a Class and Type, data as XML and a Name get validated XML string and the ddid of the new object
    Function ValidateUpdateDataByClassType(ByVal strName As String, ByVal lClass As Integer, ByVal lType As Integer, ByVal strXML As String, ByRef strXMLOutput As String, ByVal cbXMLMax As Integer, ByRef ddId As Long) As Long
        ' Validates the data and may create a new object of lClass and lType; the new object's
        ' ddid comes back through ddId.
        Dim ddid1 As Integer = 0
        Dim retVal As Long = -1

        Try
            retVal = SAApp.Lexus_ValidateXMLAttribBufferAndMaybeCreateObject(lClass, lType, strName, strXML, strXMLOutput, cbXMLMax, 1, ddid1)
            ddId = ddid1
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtofindobjectinlockedobjectcollection, exc)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Same validation for a cached diagram, using the diagram's edit handle and a final argument
    ''' of 0 instead of 1.
    ''' </summary>
    Function ValidateDiagramData(ByVal ddId As Long, ByVal strName As String, ByVal strXML As String, ByRef strXMLOutput As String, ByVal cbXMLMax As Integer) As Long
        Dim retVal As Long = -1
        Dim objSADiag As SADiagramObject = Nothing

        objSADiag = GetDiagramObject(ddId, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If
        Dim diagClass As Integer
        Dim diagType As Integer
        diagType = objSADiag.SAType
        diagClass = objSADiag.SAClass

        Try
            retVal = SAApp.Lexus_ValidateXMLAttribBufferAndMaybeSaveObject(ddId, diagClass, diagType, strName, objSADiag.saEditHandle, strXML, strXMLOutput, cbXMLMax, 0)
            objSADiag = Nothing
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtofindobjectinlockedobjectcollection, exc)
        End Try
        Return retVal
    End Function

    'Update the symbol property on a locked diagram 
    Public Function ValidateSymbolData(ByVal ddId As Integer, ByVal diagramddid As Long, ByVal strName As String, ByVal strXML As String, ByRef strXMLOutput As String, ByVal cbXMLMax As Integer) As Long
        ' Validates data for a symbol on a cached diagram. The symbol's edit handle is reused from
        ' the diagram's handle collection or obtained now. With no id or no handle the symbol is
        ' created; otherwise it is saved through its handle. Negative ids are treated as 0.
        Dim retVal As Long = -1
        Dim objSADiag As SADiagramObject = Nothing
        Dim symType As Integer
        Dim symEdHand As Integer
        Dim symId As Integer

        objSADiag = GetDiagramObject(diagramddid, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If

        ' GetSymbolType also caches the symbol, so ReleaseDiagramObject frees it later.
        symType = objSADiag.GetSymbolType(ddId)
        symEdHand = objSADiag.GetSymEditHandle(ddId)
        If ddId < 0 Then
            symId = 0
        Else
            symId = ddId
        End If

        If symEdHand = 0 Then
            symEdHand = objSADiag.AddSymEditHandleToCollection(symId)
        End If

        Try
            If symId <= 0 Or symEdHand = 0 Then 'new symbol
                retVal = SAApp.Lexus_ValidateXMLAttribBufferAndMaybeCreateObject(CLASS_SYMBOL, symType, strName, strXML, strXMLOutput, cbXMLMax, 0, symId)
            Else
                retVal = SAApp.Lexus_ValidateXMLAttribBufferAndMaybeSaveObject(ddId, CLASS_SYMBOL, symType, strName, symEdHand, strXML, strXMLOutput, cbXMLMax, 0)
            End If
            objSADiag = Nothing
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtofindobjectinlockedobjectcollection, exc)
        End Try
        Return retVal
    End Function

    'Given a ddid return the meta property XML as a simple "MetaItem"
    Public Function GetMetaDataForItem(ByVal ddId As Long) As String
        Dim objSA As SAObject
        Try
            objSA = GetObject(ddId, False, False, False)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobject, exc)
        End Try
        Return objSA.XMLMetaData
    End Function

    '  Given a diagram ddid return the definition of the diagram as XML for our own use  

    Public Function GetDiagramXML(ByVal ddId As Long) As String
        Return GetDiagramXML(ddId, False)
    End Function

    ''' <summary>
    ''' Returns XML for a cached diagram. Under CalledFromSaxt the raw XML, already synchronised
    ''' with definition values, is reshaped by Template_SAXT.xml from the SA2001 folder. With
    ''' withMetaInformation, a MetaItems document for the symbol types on the canvas is appended to
    ''' the root. Other callers get the XML already customised inside SADiagramObject.GetXML.
    ''' </summary>
    Public Function GetDiagramXML(ByVal ddid As Long, ByVal withMetaInformation As Boolean) As String
        Dim listOfIgnoreProperties As ArrayList = Nothing
        Dim objSADiag As SADiagramObject = Nothing
        objSADiag = GetDiagramObject(ddid, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If

        Dim strData As String = objSADiag.GetXML(m_enumInvocation)

        If m_enumInvocation = InvocationCall.CalledFromSaxt Then
            '//Get Diag Type XML for XSLT stylesheet from S.A.
            Dim myDOMdiagram As New System.Xml.XmlDocument
            Dim myDOMSymbolTypes As System.Xml.XmlDocument = Nothing

            myDOMdiagram.LoadXml(strData)
            'Delivers the Symbol Type Xml information      
            'Evaluate the XML according to the Template_SAXT.XML  into standard SAXMl formate (that was used previously for NC)
            If withMetaInformation Then
                listOfIgnoreProperties = New ArrayList
                ' GetSymbolTypesXML fills listOfIgnoreProperties. The same list is then set as
                ' IgnoreProperties, so those symbol properties are copied back after the template
                ' filter.
                myDOMSymbolTypes = GetSymbolTypesXML(myDOMdiagram, listOfIgnoreProperties)
            End If

            Dim ctcDiagramXSLT As New TemplateXMLCustomise(GetSA2001ExePath() & "Template_SAXT.xml", strData)
            ctcDiagramXSLT.IgnoreProperties = listOfIgnoreProperties
            Dim customisedDiagramXML As System.Xml.XmlDocument = ctcDiagramXSLT.CustomiseXML()

            If withMetaInformation And Not myDOMSymbolTypes Is Nothing Then
                ' ImportNode with deep True copies the whole MetaItems tree into the output
                ' document before it is appended.
                customisedDiagramXML.DocumentElement.AppendChild(customisedDiagramXML.ImportNode(myDOMSymbolTypes.DocumentElement, True))
            End If
            strData = customisedDiagramXML.OuterXml
        End If
        Return strData
    End Function

    'Given a ddid return the definition of the diagram as Just Meta Properties in XML
    Public Function GetDiagramMetaItemAsXML(ByVal ddId As Long) As String
        ' The diagram accessors from here on use the cache only, so the diagram must have been
        ' loaded by GetDiagramLockForItem; otherwise they throw Failedtogetdiagramobject.
        Dim objSADiag As SADiagramObject = Nothing

        objSADiag = GetDiagramObject(ddId, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If

        Dim strData As String = objSADiag.GetMetaData
        Return strData
    End Function

    'Given a DDID of a diagram, return just the Property data as XML
    Public Function GetDiagramDataAsXML(ByVal ddId As Long) As String
        Dim objSADiag As SADiagramObject = Nothing

        objSADiag = GetDiagramObject(ddId, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If

        Dim strData As String = objSADiag.GetDataAsXML
        Return strData
    End Function

    'Given a DDID of a Connected diagram, update the data for the diagram
    Public Sub SetDiagramDataAsXML(ByVal ddId As Long, ByVal strDiagramdataXML As String)
        Dim objSADiag As SADiagramObject = Nothing

        objSADiag = GetDiagramObject(ddId, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If

        ' Sets the data on the COM diagram; nothing here calls Save.
        objSADiag.SetDataAsXML(strDiagramdataXML)
    End Sub

    ' Get diagram SymbolData as XML 
    Public Function GetSymbolDataAsXML(ByVal symddID As Long, ByVal diagramddID As Long) As String
        Dim objSADiag As SADiagramObject = Nothing

        objSADiag = GetDiagramObject(diagramddID, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If

        ' Reading symbol data also caches the symbol for later release.
        Dim strData As String = objSADiag.GetDataAsXML(symddID)
        Return strData
    End Function

    '  Get diagram SymbolMetaData as XML 
    Public Function GetSymbolMetaDataAsXML(ByVal symddID As Long, ByVal diagramddID As Long) As String

        Dim objSADiag As SADiagramObject = Nothing

        objSADiag = GetDiagramObject(diagramddID, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If

        Dim strData As String = objSADiag.GetMetaData(symddID)
        Return strData
    End Function

    Public Sub SetSymbolDataAsXML(ByVal symddID As Long, ByVal diagramddID As Long, ByVal strSymbolDataXML As String)
        Dim objSADiag As SADiagramObject = Nothing

        objSADiag = GetDiagramObject(diagramddID, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If
        objSADiag.SetDataAsXML(strSymbolDataXML, symddID)
    End Sub
    'Create a new symbol on a Diagram
    Public Function CreateSymbol(ByVal diagramddID As Long, ByVal strSymbolName As String, ByVal saSymbolType As Integer) As Long
        Dim objSADiag As SADiagramObject = Nothing
        objSADiag = GetDiagramObject(diagramddID, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If
        ' Returns the symbol's Handle, or 0 when creation returns Nothing.
        Dim symHandle As Long = objSADiag.CreateSymbol(strSymbolName, saSymbolType)
        Return symHandle
    End Function
    ' Given a DDID Pass in the Diagram XML (in our format) to Save the diagram - previously gotten with GetDiagramXML
    Public Function SaveDiagram(ByVal diagramddID As Long, ByVal strDiagramXML As String) As String
        ' SetXML passes the new XML together with the XML last produced by GetXML, then keeps the
        ' new XML as the baseline for the next save. It returns the XML it was given.
        Dim objSADiag As SADiagramObject = Nothing
        objSADiag = GetDiagramObject(diagramddID, True)
        If objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
        End If
        Dim custDiagramXML As String = objSADiag.SetXML(strDiagramXML)
        Return custDiagramXML
    End Function

    ' Test a connection to an encyclopedia without opening the encyclopedia 
    Function VerifyServerConnection(ByVal v_lngDataBaseType As Long, ByVal v_strServer As String) As Boolean
        ' Tests an OLE DB connection string built with the configured credentials through SA;
        ' returns False when SA has not been started.
        Dim bRetVal As Boolean
        Dim bWinSecurity As Boolean
        Dim sConnection As String = String.Empty
        SetupConnectionCommon(sConnection, v_lngDataBaseType, v_strServer, bWinSecurity)
        If Not SAApp Is Nothing Then
            bRetVal = SAApp.Lexus_VerifyServerConnection(sConnection)
        End If
        VerifyServerConnection = bRetVal
    End Function

    ''' <summary>
    ''' Refuses a diagram already in the cache with Diagramisalreadylocked; otherwise loads the
    ''' diagram and caches it. The cached entry is what the cache-only accessors rely on, and
    ''' ReleaseDiagramObject removes it.
    ''' </summary>
    Public Function GetDiagramLockForItem(ByVal diagramddID As Long) As Boolean
        Dim objSADiag As SADiagramObject = Nothing
        objSADiag = GetDiagramObject(diagramddID, True)
        If Not objSADiag Is Nothing Then
            Throw New SAWrapperException(Exceptions.Diagramisalreadylocked, New System.Runtime.InteropServices.COMException("", SAERR_OBJECTISLOCKED))
        End If
        Try
            objSADiag = GetDiagramObject(diagramddID, False)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject, exc)
        End Try
        Return True
    End Function

    'Given a DDID of a Object release the object
    Sub ReleaseObject(ByVal ddId As Long)
        ' Frees the cached definition's COM object and edit session and removes its "_" & ddid
        ' entry. Errors, including a ddid that is not cached, are ignored.
        Try
            Dim objSA As SAObject
            objSA = GetObject(ddId, True, True, False)
            objSA.ReleaseObject()
            objSA = Nothing
            SAObjects.Remove("_" & ddId.ToString)
        Catch exc As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as ReleaseObject, except that a missing wrapper skips the COM release; the removal
    ''' still runs and its error is ignored.
    ''' </summary>
    Sub ReleaseDefinition(ByVal ddId As Long)
        Try
            Dim objSA As SAObject
            objSA = GetObject(ddId, True, True, False)
            If Not objSA Is Nothing Then
                objSA.ReleaseObject()
            End If
            objSA = Nothing
            SAObjects.Remove("_" & ddId.ToString)
        Catch exc As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the lock flag set by GetLockForDiagram; the diagram stays cached and its COM
    ''' objects stay alive.
    ''' </summary>
    Sub ReleaseDiagramProperties(ByVal ddId As Long)
        Try
            Dim objSADiag As SADiagramObject = Nothing
            objSADiag = GetDiagramObject(ddId, True)
            If objSADiag Is Nothing Then
                Throw New SAWrapperException(Exceptions.Failedtogetdiagramobject)
            End If
            objSADiag.Unlock()
        Catch exc As System.Exception
        End Try
    End Sub


    ''' <summary>
    ''' Clears the flag set by GetLockForDefinition when the definition is cached. For an uncached
    ''' ddid, a new unlocked wrapper is built and discarded.
    ''' </summary>
    Sub ReleaseDefinitionProperties(ByVal ddId As Long)
        Try
            Dim objSA As SAObject
            objSA = GetObject(ddId, False, False, False)
            If objSA Is Nothing Then
                Throw New SAWrapperException(Exceptions.Failedtoopenobject)
            End If
            objSA.Unlock()
        Catch exc As System.Exception
        End Try

    End Sub

    ''' <summary>
    ''' Releases every cached symbol with its edit session, then the diagram's edit session and COM
    ''' object, and removes the ddid from the diagram cache. Errors are ignored.
    ''' </summary>
    Sub ReleaseDiagramObject(ByVal ddId As Long)
        Try
            Dim objSADiag As SADiagramObject
            objSADiag = GetDiagramObject(ddId, True)
            objSADiag.ReleaseObject()
            objSADiag = Nothing
            SADiagObjects.Remove(ddId.ToString)
        Catch exc As System.Exception
        End Try
    End Sub

    'Given a ddid of a Definition change the property and re-Save
    Public Sub UpdateDefinitionProperty(ByVal ddId As Long, ByVal propertyName As String, ByVal propertyValue As String)
        ' Loads the definition locked (or takes the cached wrapper), sets the property, saves and
        ' releases it, so it always ends up uncached.
        Dim objSA As SAObject = Nothing

        Try
            objSA = GetObject(ddId, True, False, False)
            If objSA IsNot Nothing Then
                objSA.updateProperty(propertyName, propertyValue)
                objSA.Save()
                ReleaseObject(ddId)
            End If
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobject, exc)
        End Try
    End Sub

    'update symbol properties of a locked diagram 
    Public Sub UpdateSymbolProperty(ByVal diagramDDID As Long, ByVal symbolDDID As Long, ByVal symbolName As String, ByVal symbolType As Integer, ByVal propertyName As String, ByVal propertyValue As String)
        ' Needs the diagram to be cached; without it nothing happens.
        Dim objSADiag As SADiagramObject = Nothing
        Try
            objSADiag = GetDiagramObject(diagramDDID, True)
            If objSADiag IsNot Nothing Then
                objSADiag.UpdateSymbolProperty(symbolDDID, symbolName, symbolType, propertyName, propertyValue)

            End If
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobject, exc)
        End Try
    End Sub

    Public Function CheckDefinitionAlreadyExists(ByVal strDefinitionName As String, ByVal definitiontype As Integer) As Boolean
        Dim bExists As Boolean = False

        Try
            ' Any failure, whatever its cause, is reported as
            ' Failedtoopenobjectpossiblybecauseitislocked.
            bExists = SAEncy.CheckDefinitionAlreadyExists(strDefinitionName, definitiontype)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobjectpossiblybecauseitislocked, exc)
        End Try
        Return bExists
    End Function

    Public Function CheckDiagramAlreadyExists(ByVal strDiagramName As String, ByVal diagramtype As Integer) As Boolean
        Dim bExists As Boolean = False

        Try
            bExists = SAEncy.CheckDiagramAlreadyExists(strDiagramName, diagramtype)
        Catch exc As System.Exception
            Throw New SAWrapperException(Exceptions.Failedtoopenobjectpossiblybecauseitislocked, exc)
        End Try
        Return bExists
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'PRIVATE FUNCTIONS
    Private Function GetObject(ByVal ddId As Integer, ByVal bLock As Boolean, ByVal bCollectionOnly As Boolean, ByVal bOnlyIfNotInCollection As Boolean) As SAObject
        ' Central lookup for definition wrappers. A ddId already in SAObjects returns the cached
        ' wrapper, or throws Definitionisalreadylocked when bOnlyIfNotInCollection is set. On a
        ' miss it returns Nothing if bCollectionOnly, else builds a new wrapper, caching it under
        ' "_" & ddid only when bLock. So (5, True, False, True) locks ddid 5 once and fails the
        ' second time, and (5, True, True, False) finds it without creating anything.
        Dim objSA As SAObject = Nothing

        If (SAObjects.Count > 0) Then
            For Each objSA In SAObjects
                If objSA.ddId = ddId Then
                    If bOnlyIfNotInCollection Then
                        objSA = Nothing
                        Throw New SAWrapperException(Exceptions.Definitionisalreadylocked, New System.Runtime.InteropServices.COMException("", SAERR_OBJECTISLOCKED))
                    Else
                        Return objSA
                    End If
                End If
            Next
            ' After a full scan without a match the loop variable still holds the last item, so it
            ' is reset before the creation check.
            objSA = Nothing
        End If

        If objSA Is Nothing AndAlso Not bCollectionOnly Then
            objSA = New SAObject(ddId, bLock, SAApp, m_enumInvocation)

            'If we are locking the object then put it in the collection
            If (bLock = True) Then
                ' The "_" prefix keeps the key non-numeric, e.g. _42; ReleaseObject removes
                ' entries by the same key.
                SAObjects.Add(objSA, "_" & ddId.ToString)
            End If
        End If
        Return objSA
    End Function

    Private Function GetDiagramObject(ByVal ddId As Integer, ByVal bCollectionOnly As Boolean) As SADiagramObject
        ' Diagram counterpart of GetObject, without the already-locked check. A cached hit is
        ' returned; a miss returns Nothing when bCollectionOnly, otherwise a new wrapper is
        ' created and always cached under the ddid.
        Dim objSADiag As SADiagramObject = Nothing

        If (SADiagObjects.Count > 0) Then
            For Each objSADiag In SADiagObjects
                If objSADiag.ddId = ddId Then
                    Return objSADiag
                End If
            Next
            objSADiag = Nothing
        End If

        If objSADiag Is Nothing AndAlso Not bCollectionOnly Then
            objSADiag = New SADiagramObject(ddId, SAApp, m_enumInvocation)
            ' The Integer key is converted to text, so 42 becomes "42", matching the ddId.ToString
            ' used by ReleaseDiagramObject.
            SADiagObjects.Add(objSADiag, ddId)
        End If
        Return objSADiag
    End Function

    'INTERNAL
    ' The SymbolTypesXML produced uses the VDX XML. This could be changed when the XSLT stylesheet is changed as it is only a lookup table. The XML node attributes should be generated with implicit values so this function would need to be updated.
    Private Function GetSymbolTypesXML(ByVal diagramMinorType As Integer, ByVal symbolTypesOnCanvas As ArrayList, ByVal neededProperties As ArrayList) As XmlDocument
        ' Image files are exported into the session folder while the document is built.
        Return SAEncy.GetSymbolTypesXML(diagramMinorType, symbolTypesOnCanvas, m_strTempOutputFolder, neededProperties)
    End Function

    ' Get the DefinitionType for a Symbol Type from the Encyclopedia
    Public Function GetDefinitionTypeForSymbol(ByVal symbolType As Integer) As Integer
        Return SAEncy.GetDefinitionTypeForSymbol(symbolType)
    End Function

    'INTERNAL
    Private Function GetSymbolTypesXML(ByVal diagramDocument As XmlDocument, ByVal neededProperties As ArrayList) As XmlDocument
        ' Takes the diagram minor type from the root SADiagram and the distinct minor types of its
        ' SASymbol children, then builds the metadata document. A missing type attribute throws
        ' NullReferenceException.
        Dim diagramType As Integer = Convert.ToInt32(diagramDocument.SelectSingleNode("/Class/SADiagram/@SAObjMinorTypeNum").Value)
        Dim symbolElementList As XmlNodeList = diagramDocument.SelectNodes("/Class/SADiagram/SASymbol")
        Dim symbolTypesXMLDocument As XmlDocument = New XmlDocument()
        Dim symbolTypes As ArrayList = New ArrayList()
        Dim symbolElement As XmlElement
        Dim symbolType As Integer

        For Each symbolElement In symbolElementList
            symbolType = CType(symbolElement.Attributes("SAObjMinorTypeNum").Value, Integer)
            ' Each symbol type is kept once; symbols of types 4, 9, 4 give [4, 9], in first-seen
            ' order.
            If Not symbolTypes.Contains(symbolType) Then
                symbolTypes.Add(symbolType)
            End If
        Next

        Return GetSymbolTypesXML(diagramType, symbolTypes, neededProperties)
    End Function

    Public Function GetDisplayedPropertyName(ByVal symbolDDID As Integer, ByVal diagramDDID As Integer) As String
        ' Returns an empty string when the diagram is not cached.
        Dim objSADiag As SADiagramObject = GetDiagramObject(diagramDDID, True)

        If Not (objSADiag Is Nothing) Then
            Dim symbolType As Integer = objSADiag.GetSymbolType(symbolDDID)
            Return SAEncy.GetDisplayMetaProperty(symbolType)
        End If

        Return String.Empty
    End Function

    Public Function GetInternalData(ByVal DataItem As Long, ByRef workspaceEnable As Object) As Long
        Return SAApp.Lexus_GetInternalData(DataItem, workspaceEnable)
    End Function

    ''' <summary>
    ''' Finds SA2001's install folder through the registry: the SA2001.Application ProgID's CLSID,
    ''' then that CLSID's LocalServer32 path, cut after the last separator. C:\SA\SA2001.exe gives
    ''' C:\SA\. The result is cached once non-empty. GetValue returns Nothing for a missing key, and
    ''' ToString then throws NullReferenceException.
    ''' </summary>
    Private Function GetSA2001ExePath() As String
        If m_SA2001ExePath = "" Then
            Dim ProgID As String = Me.GetRegistryValue("HKEY_CLASSES_ROOT\SA2001.Application\Clsid", "")
            Dim ClsiD As String = Me.GetRegistryValue("HKEY_CLASSES_ROOT\Clsid\" & ProgID & "\LocalServer32", "")
            ' InStrRev is one-based and Left keeps that many characters, so the separator is kept.
            ' With no separator, i is 0 and the result is empty, which makes the next call read
            ' the registry again.
            Dim i As Integer = InStrRev(ClsiD, Path.DirectorySeparatorChar)
            m_SA2001ExePath = (Left(ClsiD, i))
        End If
        Return m_SA2001ExePath
    End Function
    '  Gets Registry entries
    Private Function GetRegistryValue(ByVal keyname As String, ByVal valuename As String) As String
        Dim value As Object = ""
        Dim RegistryValue As Object = Microsoft.Win32.Registry.GetValue(keyname, valuename, value)
        Return RegistryValue.ToString
    End Function

    ' Sets the Workspace ID for calling agent. Necessary using SAXT so that absence and queries can happen
    Public Function SetWorkspaceID(ByVal workspaceId As Integer) As Integer
        Return SAEncy.SetWorkspaceID(workspaceId)
    End Function

    'Returns the Workspace ID for calling agent 
    Public Function GetWorkspaceID() As Integer
        Return SAEncy.GetWorkspaceID()
    End Function

    ' Returns workspaceTree for Matrix Export
    Public Function GetWorkspaceTree(ByVal lEncyType As Long, ByVal sServer As String, ByVal sEncyName As String) As String
        ' Calls the sasf_workspacesRetrieveTree database function with 0 and returns every row's
        ' text, each followed by CRLF, or an empty string when no rows come back.
        Dim util As SADUTILSLib.Utils
        util = New SADUTILSLib.Utils
        Dim bWinSecurity As Boolean
        Dim sTree As String = String.Empty
        Dim sConnection As String = String.Empty

        SetupConnectionCommonNoProvider_ex(sConnection, lEncyType, sServer, bWinSecurity)

        Try
            Dim connection As DbConnection
            Dim command As DbCommand
            Dim sQuery As String
            Dim rdr As DbDataReader
            If lEncyType = LNG_ENCYTYPEORACLE Then
                connection = New System.Data.OracleClient.OracleConnection(sConnection)
                connection.Open()

                sQuery = "alter session set current_schema = """ & UCase(sEncyName).Replace("""", """""") & """"
                command = connection.CreateCommand
                command.CommandText = sQuery
                command.ExecuteNonQuery()
            Else
                connection = New System.Data.SqlClient.SqlConnection(sConnection)
                connection.Open()
                connection.ChangeDatabase(sEncyName)
            End If

            sQuery = ""
            If lEncyType = LNG_ENCYTYPESQL Then
                sQuery = "select dbo.sasf_workspacesRetrieveTree(0)   "
                ' codeline not to be aligned - strange SQL issue !!!!!
            ElseIf lEncyType = LNG_ENCYTYPEORACLE Then
                sQuery = "SELECT sasf_workspacesRetrieveTree(0) From Dual "
            End If

            command = connection.CreateCommand
            command.CommandText = sQuery
            rdr = command.ExecuteReader()

            If rdr.HasRows Then
                Do While rdr.Read()
                    sQuery = ""
                    sTree = sTree + rdr.GetString(0) + vbCrLf
                Loop
            End If

            rdr.Close()
            connection.Close()

        Catch sqlex As System.Exception
            Throw New SAWrapperException(Exceptions.ErrorOpeningCatalog, sqlex)
        End Try

        Return sTree
    End Function
    ' returns Workspace Name
    Public Function GetWorkspaceName() As String
        Return SAEncy.GetWorkspaceName()
    End Function

    ' returns whether Encyclopedia is Workspace enabled 
    Public Function IsEncyWorkspaceEnabled() As Boolean
        Return SAEncy.IsEncyWorkspaceEnabled()
    End Function

    'Inner classes section

    'This inner class defines a SA2001 Object(definition or diagram) and properties that are accessed here.  
    Partial Private Class SAObject
        ''' <summary>
        ''' Wrapper around a COM Definition for one ddid. Its property reads go to the live COM
        ''' object, so they fail after ReleaseObject. Lock and Unlock only flip a local flag; the
        ''' edit handle released in ReleaseObject is the session held in SA.
        ''' </summary>
        Private SAApp As Lexus
        Private objSAEntity As Definition
        ''' <summary>
        ''' Edit session handle; 0 means none is held.
        ''' </summary>
        Private m_SAEditHandle As Integer
        Private m_ddid As Integer
        Private isLocked As Boolean
        ReadOnly Property SAClass() As Integer
            Get
                Return objSAEntity.SAClass
            End Get
        End Property
        ReadOnly Property SAType() As Integer
            Get
                Return objSAEntity.SAType
            End Get
        End Property
        ReadOnly Property ddId() As Integer
            Get
                Return objSAEntity.ddId
            End Get
        End Property

        ReadOnly Property saEditHandle() As Integer
            Get
                Return m_SAEditHandle
            End Get
        End Property
        ReadOnly Property IsReadOnly() As Boolean
            Get
                Return objSAEntity.[ReadOnly]
            End Get
        End Property

        Public Sub Unlock()
            isLocked = False
        End Sub

        ''' <summary>
        ''' A second Lock before Unlock throws DiagramPropertiesLocked: Lock then Lock fails, while
        ''' Lock, Unlock, Lock succeeds.
        ''' </summary>
        Public Sub Lock()
            If isLocked Then
                Throw New SAWrapperException(Exceptions.DiagramPropertiesLocked)
            Else
                isLocked = True
            End If
        End Sub
        Public ReadOnly Property XML() As String
            Get
                Return objSAEntity.GetDataAsXML
            End Get
        End Property
        Public ReadOnly Property XMLMetaData() As String
            Get
                Return objSAEntity.MetaItem.GetMetaDataXML
            End Get
        End Property
        'Update the meta properties of the object
        Public Sub updateProperty(ByVal propertyName As String, ByVal propertyValue As String)
            ' Saves immediately, so a caller that calls Save afterwards saves the object twice.
            objSAEntity.SetProperty(propertyName, propertyValue)
            Save()
        End Sub
        Public Sub UpdateData(ByVal strData As String)
            ' Replaces the data from XML and saves immediately.
            objSAEntity.SetDataAsXML(strData)
            Save()
        End Sub

        Public Sub Save()
            objSAEntity.Save()
        End Sub

        Public Sub ReleaseObject()
            ' The COM release comes first. The edit session is then released by ddid and handle,
            ' and the handle is zeroed so a second call does not release it again.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objSAEntity)
            If Not (m_SAEditHandle = 0) Then
                Dim params As String = ""
                SAApp.Lexus_ReleaseSAEditSession(m_ddid, m_SAEditHandle, params, 1000)
                m_SAEditHandle = 0
            End If
            objSAEntity = Nothing
        End Sub


    End Class

    '  This inner class defines a diagram, its symbols and properties that are accessed here.  
    Partial Private Class SADiagramObject
        ''' <summary>
        ''' Wrapper around a COM Diagram. It also caches the symbols it touches (SASymbolColl) and
        ''' the symbol edit handles (SASymEditHandleColl, keyed by Str(ddid)), so ReleaseObject can
        ''' free them all together.
        ''' </summary>
        Private SAApp As Lexus
        Private objSAEntity As Diagram
        Private SASymbolColl As Collection
        Private SASymEditHandleColl As Collection
        ''' <summary>
        ''' Customised XML from the last GetXML, passed to the COM SetXML as the previous version of
        ''' the diagram.
        ''' </summary>
        Private strCustDiagramXML As String
        ''' <summary>
        ''' The public tag and attribute names are also used by TemplateXMLCustomise, e.g. STR_DDID
        ''' to match parents by SAObjId.
        ''' </summary>
        Public Const STR_TEMPLATE_SAXT As String = "Template_SAXT.xml"
        Private Const STR_TEMPLATE_VISIO As String = "Template_VISIO.xml"
        Public Const STR_SYMBOL_TAG As String = "SASymbol"
        Private Const STR_DEFINITION_TAG As String = "SADefinition"
        Private Const STR_DDID_DEFINTION_TAG As String = "SASymIdDef"
        Public Const STR_PROPERTY_NAME_TAG As String = "SAPrpName"
        Public Const STR_PROPERTY_VALUE_TAG As String = "SAPrpValue"
        Public Const STR_DDID As String = "SAObjId"
        Public Const STR_PROPERTY_TAG As String = "SAProperty"
        Public Const STR_CLASS_TAG As String = "Class"
        Public Const STR_CLASSES_TAG As String = "Classes"
        Private isLocked As Boolean = False
        Private m_SAEditHandle As Integer
        Private m_ddid As Integer

        Public Sub New()
        End Sub

        ReadOnly Property SAClass() As Integer
            Get
                Return objSAEntity.SAClass
            End Get
        End Property
        Public Sub Unlock()
            isLocked = False
        End Sub

        Public Sub Lock()
            If isLocked Then
                Throw New SAWrapperException(Exceptions.DiagramPropertiesLocked)
            Else
                isLocked = True
            End If
        End Sub

        ReadOnly Property SAType() As Integer
            Get
                Return objSAEntity.SAType
            End Get
        End Property
        ReadOnly Property ddId() As Integer
            Get
                Return objSAEntity.ddId
            End Get
        End Property

        'Released the SAEditHandle tied to the definition
        Public Sub ReleaseSAEditHandle()
            If Not (m_SAEditHandle = 0) Then
                Dim params As String = ""
                SAApp.Lexus_ReleaseSAEditSession(m_ddid, m_SAEditHandle, params, 1000)
                m_SAEditHandle = 0
            End If
        End Sub

        'Given the DDID of a symbol on a Diagram return the SymbolType
        Default Public ReadOnly Property GetSymbolType(ByVal ddId As Integer) As Integer
            Get
                ' Default property, so objSADiag(ddid) reads a symbol's type. Returns -1 when the
                ' diagram has no such symbol; a found symbol is cached for later release.
                Dim objSym As Symbol
                Dim retVal As Integer = -1
                objSym = objSAEntity.GetSymbolById(ddId)
                If Not objSym Is Nothing Then
                    retVal = objSym.SAType
                End If
                AddSymbolToCollection(objSym)
                Return retVal
            End Get
        End Property

        'Returns the EditSessionID 
        ReadOnly Property saEditHandle() As Integer
            Get
                Return m_SAEditHandle
            End Get
        End Property

        'Add a symbol to a diagram
        Private Sub AddSymbolToCollection(ByVal objSASym As Symbol)
            ' Deduplicates by symbol Handle, so repeated lookups of one symbol keep a single
            ' cached reference. Nothing is ignored.
            Dim objSym As Symbol
            If objSASym Is Nothing Then Exit Sub
            For Each objSym In SASymbolColl
                If objSym.Handle = objSASym.Handle Then
                    Exit Sub
                End If
            Next
            SASymbolColl.Add(objSASym)
        End Sub

        ' Add a symbol edit handle to a diagram and return the handle
        Function AddSymEditHandleToCollection(ByVal ddId As Integer) As Integer

            ' Opens an edit session for the symbol and stores a positive handle under Str(ddId). A
            ' failure returns 0 and stores nothing. Str puts a leading space before non-negative
            ' numbers (Str(42) is " 42"), so every lookup must use Str as well.
            Dim EdHandle As Integer
            Dim params As String = ""
            Try
                SAApp.Lexus_GetSAEditSession(ddId, False, params, 1000, EdHandle)

            Catch ex As System.Exception
                EdHandle = 0
            End Try
            If EdHandle > 0 Then
                SASymEditHandleColl.Add(EdHandle, Str(ddId))
            End If

            Return EdHandle

        End Function
        'Get the edit handle for the symbol specified
        Function GetSymEditHandle(ByVal ddId As Integer) As Integer
            Dim symedhand As Integer = 0
            ' Resume Next turns a missing key into the default value 0.
            On Error Resume Next
            symedhand = SASymEditHandleColl(Str(ddId))
            Return symedhand
        End Function

        ''' <summary>
        ''' Finds a cached symbol by name and type; when several share both, the first match wins.
        ''' </summary>
        Private Function GetSymbolFromCollection(ByVal symbolName As String, ByVal symbolType As Integer) As Symbol
            Dim currSymbol As Symbol
            For Each currSymbol In SASymbolColl
                If (currSymbol.name = symbolName And currSymbol.SAType = symbolType) Then
                    Return currSymbol
                End If
            Next
            Return Nothing
        End Function

        ' Gets the Diagram property data as XML 
        Public ReadOnly Property GetDataAsXML() As String
            Get
                Return objSAEntity.GetDataAsXML()
            End Get
        End Property

        'Gets the customised Diagram definition XML 
        Public ReadOnly Property GetCustDiagramXML() As String
            Get
                Return strCustDiagramXML
            End Get
        End Property

        'Returns the Diagram,Symbols properties 
        Public ReadOnly Property GetMetaData() As String
            Get
                Return objSAEntity.MetaItem.GetMetaDataXML
            End Get
        End Property

        'Sets the Diagram properties
        Public Sub SetDataAsXML(ByVal strData As String)
            objSAEntity.SetDataAsXML(strData)
        End Sub

        ' Returns the symbol properties 
        Public ReadOnly Property GetDataAsXML(ByVal ddId As Integer) As String
            Get
                Dim objSym As Symbol
                Dim strData As String = String.Empty

                objSym = objSAEntity.GetSymbolById(ddId)
                If Not objSym Is Nothing Then
                    strData = objSym.GetDataAsXML()
                End If
                AddSymbolToCollection(objSym)
                Return strData
            End Get
        End Property

        'Returns the symbol meta properties 
        Public ReadOnly Property GetMetaData(ByVal ddId As Integer) As String
            Get
                Dim objSym As Symbol
                Dim strData As String = String.Empty
                objSym = objSAEntity.GetSymbolById(ddId)
                If Not objSym Is Nothing Then
                    strData = objSym.MetaItem.GetMetaDataXML
                End If
                AddSymbolToCollection(objSym)
                Return strData
            End Get

        End Property

        ' Sets the symbol properties
        Public Sub SetDataAsXML(ByVal strData As String, ByVal ddId As Integer)
            Dim objSym As Symbol = objSAEntity.GetSymbolById(ddId)

            If Not objSym Is Nothing Then
                objSym.SetDataAsXML(strData)
            End If
            AddSymbolToCollection(objSym)
        End Sub

        'GetOldXML
        Public Function GetXML(ByVal enumCalledFrom As InvocationCall) As String
            ' Gets the diagram XML from COM. Under CalledFromSaxt it returns the XML after
            ' SynchroniseSymbolProperty and leaves strCustDiagramXML empty. Other callers get it
            ' reshaped by the STR_TEMPLATE_VISIO template from SA's exe folder, and the result is
            ' stored in strCustDiagramXML. A failed COM GetXML returns an empty string.
            Dim bRetVal As Boolean = True
            Dim str As String = String.Empty
            strCustDiagramXML = String.Empty
            bRetVal = objSAEntity.GetXML(str)
            If bRetVal Then
                '//Get Diag Type XML for XSLT stylesheet from S.A.
                Dim strVisioGeneralTemplateDocument As String
                Dim strTemplateFileName As String
                strVisioGeneralTemplateDocument = SAApp.Lexus_GetExePath()
                If enumCalledFrom = SAWrapper.InvocationCall.CalledFromSaxt Then
                    Dim strDiagramDataString As String = String.Empty
                    strTemplateFileName = strVisioGeneralTemplateDocument & STR_TEMPLATE_SAXT
                    strDiagramDataString = SynchroniseSymbolProperty(str)
                    str = strDiagramDataString
                Else
                    strTemplateFileName = strVisioGeneralTemplateDocument & STR_TEMPLATE_VISIO
                End If
                If Not enumCalledFrom = SAWrapper.InvocationCall.CalledFromSaxt Then
                    Dim ctcDiagramXSLT As New TemplateXMLCustomise(strTemplateFileName, str)
                    strCustDiagramXML = ctcDiagramXSLT.CustomiseXML.OuterXml
                Else
                    Return (str)
                End If

            End If
            Return strCustDiagramXML
        End Function

        Public Function SetXML(ByVal strClientDiagramXML As String) As String
            ' The COM side receives the new XML and the previous customised XML; the new XML then
            ' becomes the previous version for the next call.
            objSAEntity.SetXML(strClientDiagramXML, strCustDiagramXML)
            strCustDiagramXML = strClientDiagramXML
            Return strClientDiagramXML
        End Function


        'Create a Symbol given the Symbol name and type on the diagram, return the symbolhandle
        Public Function CreateSymbol(ByVal strName As String, ByVal saType As Integer) As Integer
            Dim symHandle As Integer = 0
            Dim objSym As Symbol
            ' The created symbol is cached so ReleaseObject frees it.
            objSym = objSAEntity.CreateSymbol(strName, saType)
            If Not objSym Is Nothing Then
                symHandle = objSym.Handle
            End If
            AddSymbolToCollection(objSym)
            Return symHandle
        End Function

        Public Sub UpdateSymbolProperty(ByVal symbolDDID As Long, ByVal symbolName As String, ByVal symbolType As Integer, ByVal propertyName As String, ByVal propertyValue As String)
            ' Looks up the cached symbol by name and type first, then falls back to the id and
            ' caches what it finds. The property is set and saved on the symbol straight away.
            Dim objSym As Symbol = Me.GetSymbolFromCollection(symbolName, symbolType)
            If objSym Is Nothing Then
                objSym = objSAEntity.GetSymbolById(symbolDDID)
                If Not objSym Is Nothing Then
                    Me.AddSymbolToCollection(objSym)
                End If
            End If
            If Not objSym Is Nothing Then
                objSym.SetProperty(propertyName, propertyValue)
                objSym.Save()
            End If
        End Sub

        ' release all SA and collection objects for memory efficiency 
        Public Sub ReleaseObject()

            ' For each cached symbol, frees its edit session (looked up by Str(ddId)) and all its
            ' COM references, then frees the diagram's edit session and COM object. Once reached,
            ' On Error Resume Next stays active for the rest of the method, so one failing release
            ' does not stop the others.
            If Not (objSAEntity Is Nothing) Then
                If Not (SASymbolColl Is Nothing) Then
                    Dim objSym As Symbol
                    Dim symEditHandle As Integer
                    Dim strReturnString As String

                    For Each objSym In SASymbolColl
                        symEditHandle = 0
                        On Error Resume Next
                        If Not SASymEditHandleColl Is Nothing Then
                            symEditHandle = SASymEditHandleColl(Str(objSym.ddId))
                            If Not symEditHandle = 0 Then
                                strReturnString = ""
                                SAApp.Lexus_ReleaseSAEditSession(objSym.ddId, symEditHandle, strReturnString, 1000)
                            End If
                        End If
                        ' FinalReleaseComObject drops every reference count at once and returns 0.
                        If System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objSym) = 0 Then
                            objSym = Nothing
                        End If
                    Next
                    SASymbolColl = Nothing
                    SASymEditHandleColl = Nothing

                End If

                ReleaseSAEditHandle()
                If System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objSAEntity) = 0 Then
                    objSAEntity = Nothing
                End If
            End If
        End Sub

        'Synchronise the symbol element attributes properties and meta property name value to the template property name value.
        Private Function SynchroniseSymbolProperty(ByVal strDiagramXML As String) As String
            ' Copies property values from definitions onto the symbols that show them. For each
            ' SASymbol with SAProperty children and a SASymIdDef attribute, it finds the
            ' SADefinition whose SAObjId equals that value. Then, for each symbol property except
            ' those named ~C~ and ~T~, it copies the definition's SAPrpValue of the same name;
            ' e.g. an empty Owner becomes the definition's Ops. Input without symbols is returned
            ' unchanged.
            Dim xmlDiagDoc As System.Xml.XmlDocument = Nothing
            Dim xSymbolElementList As System.Xml.XmlNodeList = Nothing
            Dim xPropertyElementList As System.Xml.XmlNodeList
            Dim xSymbolElement As System.Xml.XmlNode = Nothing
            Dim strXPathQuery As String
            Dim strSymbolDDID As String
            Dim strPropertyDDID As String
            Dim strPropertyName As String

            xmlDiagDoc = New System.Xml.XmlDocument
            xmlDiagDoc.LoadXml(strDiagramXML)
            xSymbolElementList = xmlDiagDoc.GetElementsByTagName(STR_SYMBOL_TAG)
            If xSymbolElementList.Count <= 0 Then
                Return strDiagramXML
            End If
            For Each xSymbolElement In xSymbolElementList
                strSymbolDDID = String.Empty
                Dim xSymbolpath As System.Xml.XPath.XPathNavigator = Nothing
                Dim xDefinitionSymbol As System.Xml.XmlNode = Nothing
                xPropertyElementList = Nothing
                strXPathQuery = String.Empty
                xPropertyElementList = xSymbolElement.SelectNodes(STR_PROPERTY_TAG)
                If xPropertyElementList.Count > 0 Then
                    xSymbolpath = xSymbolElement.CreateNavigator
                    strSymbolDDID = xSymbolpath.GetAttribute(STR_DDID_DEFINTION_TAG, String.Empty)
                    If strSymbolDDID = String.Empty Then
                        ' Symbols without a definition id are left as they are.
                        Continue For
                    End If
                    strXPathQuery = "//Class/SADefinition[@SAObjId='" + strSymbolDDID + "']"
                    xDefinitionSymbol = xmlDiagDoc.SelectSingleNode(strXPathQuery)
                    If Not xDefinitionSymbol Is Nothing Then

                        Dim xSymbolnav As System.Xml.XPath.XPathNavigator = Nothing
                        Dim xPropertyElement1 As System.Xml.XmlNode = Nothing
                        Dim xPropertyDDID As System.Xml.XmlNode = Nothing
                        For Each xPropertyDDID In xPropertyElementList
                            strPropertyDDID = String.Empty
                            strPropertyName = String.Empty
                            xSymbolpath = xPropertyDDID.CreateNavigator
                            strPropertyName = xSymbolpath.GetAttribute(STR_PROPERTY_NAME_TAG, String.Empty)

                            If strPropertyName = "~C~" Or strPropertyName = "~T~" Then
                                Continue For
                            Else

                                strXPathQuery = "./SAProperty[@SAPrpName='" + strPropertyName + "']"
                                xPropertyElement1 = xDefinitionSymbol.SelectSingleNode(strXPathQuery)
                                If Not xPropertyElement1 Is Nothing Then
                                    xSymbolnav = xPropertyElement1.CreateNavigator
                                    ' A symbol property that has no SAPrpValue attribute is left
                                    ' unchanged.
                                    If xSymbolpath.MoveToAttribute(STR_PROPERTY_VALUE_TAG, String.Empty) Then
                                        xSymbolpath.SetValue(xSymbolnav.GetAttribute(STR_PROPERTY_VALUE_TAG, String.Empty))
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            Return xmlDiagDoc.InnerXml
        End Function

    End Class

    ' EncyObject contains code that is common to both the Visio and SAXT Application.
    Partial Private Class SAEncyObject

        ''' <summary>
        ''' Holds the SA instance and the owning SAapplication. File transfer, DGX, checkout and
        ''' back-end calls all go through SA's isaimf interface or its Encyclopedia.
        ''' </summary>
        Private SAApp As Lexus
        Private application As SAapplication
        ''' <summary>
        ''' Created by SetPartVisBackEndObject after each open; the XT property pass-throughs use
        ''' it.
        ''' </summary>
        Private objPartVisBackEnd As clsPartVis

        Private Const STR_TEMPLATE_DEFN_VISIO As String = "Template_Visio_def.xml"
        Private Const STR_XML_DECLARATION_STRING As String = "<?xml version=""1.0"" encoding=""UTF-16"" ?>"
        Private Const STR_XML_CLASS_START As String = "<Class>"
        Private Const STR_XML_CLASS_END As String = "</Class>"

        Sub New(ByVal SA As Lexus, ByVal application As SAapplication)
            SAApp = SA
            Me.application = application
        End Sub


        ''' <summary>
        ''' Replaces any earlier back end with one bound to the encyclopedia that is currently open.
        ''' Left unchanged when isaimf is unavailable.
        ''' </summary>
        Public Sub SetPartVisBackEndObject()
            Dim objSAImf As SA2001.ISAImf
            objSAImf = SAApp.Lexus_Interface("isaimf")
            If Not (objSAImf Is Nothing) Then
                objPartVisBackEnd = New PartVisBackEnd.clsPartVis(SAApp.Lexus_Encyclopedia, objSAImf)
            End If

        End Sub

        ''' <summary>
        ''' Creates the diagram with CreateDiagramQuiet, saves it and returns its ddid, or 0 when
        ''' creation returns Nothing. COM errors become Errorcreatingdiagram.
        ''' </summary>
        Public Function CreateDiagram(ByVal strName As String, ByVal saType As Integer) As Integer
            Dim lngResult As Integer = 0
            Dim objDiagram As Diagram
            Try
                objDiagram = SAApp.Lexus_Encyclopedia.CreateDiagramQuiet(strName, saType)
            Catch exc As System.Runtime.InteropServices.COMException
                Throw New SAWrapperException(Exceptions.Errorcreatingdiagram, exc)
            End Try
            If Not objDiagram Is Nothing Then
                objDiagram.Save()
                lngResult = objDiagram.ddId
                System.Runtime.InteropServices.Marshal.ReleaseComObject(objDiagram)
                objDiagram = Nothing
            End If
            Return lngResult
        End Function

        'Upload template/report file to database 
        Public Function SaveFile(ByVal strExternalFileName As String, ByVal strInternalFileName As String) As Boolean
            Dim objSAImf As SA2001.ISAImf = Nothing
            SaveFile = False
            objSAImf = SAApp.Lexus_Interface("isaimf")
            If Not objSAImf Is Nothing Then
                ' Removing the existing entry first lets the import replace it. The delete's
                ' result is not checked, so the import still runs when no entry existed.
                objSAImf.SAFileDelete(strInternalFileName)
                If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SAFileImport(strExternalFileName, strInternalFileName) Then
                    SaveFile = False
                Else
                    SaveFile = True
                End If
                If System.Runtime.InteropServices.Marshal.ReleaseComObject(objSAImf) = 0 Then
                    objSAImf = Nothing
                End If
            End If
        End Function

        Public Function GetFile(ByVal strExternalFileName As String, ByVal strInternalFileName As String) As Boolean
            Dim objSAImf As SA2001.ISAImf = Nothing
            GetFile = False
            objSAImf = SAApp.Lexus_Interface("isaimf")

            If Not objSAImf Is Nothing Then
                If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SAFileExport(strInternalFileName, strExternalFileName) Then
                    GetFile = False
                Else
                    GetFile = True
                End If
                If System.Runtime.InteropServices.Marshal.ReleaseComObject(objSAImf) = 0 Then
                    objSAImf = Nothing
                End If
            End If
        End Function
        'Get DGX file name for diagram
        Public Function GetDGXFileName(ByVal ddid As Integer) As String
            ' Opens the diagram's DGX, reads its DGX File Name attribute into a buffer of up to
            ' 32768 characters, then closes it. Any open or read error gives an empty string;
            ' close errors are ignored.
            Dim openAs As Integer
            Dim objSAImf As SA2001.ISAImf
            GetDGXFileName = String.Empty
            objSAImf = Nothing
            openAs = 0
            objSAImf = SAApp.Lexus_Interface("isaimf")

            If Not objSAImf Is Nothing Then
                If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SAOpenDiagramDGX(ddid, openAs) Then
                    GetDGXFileName = String.Empty
                Else

                    If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SAGetDiagramAttributeDGX(openAs, "DGX File Name", GetDGXFileName, 32768) Then
                        GetDGXFileName = String.Empty
                    End If

                    If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SACloseDiagramDGX(openAs) Then
                    End If
                End If

                If System.Runtime.InteropServices.Marshal.ReleaseComObject(objSAImf) = 0 Then
                    objSAImf = Nothing
                End If
            Else
                GetDGXFileName = String.Empty
            End If
        End Function
        ' upload svg file content to the report 
        Public Function GetSVGForDiagram(ByVal ddid As Integer, ByVal strFileName As String) As Boolean
            ' Opens the DGX, writes SVG to strFileName and closes it. Returns True only when the
            ' conversion reports no error; close errors are ignored.
            Dim objSAImf As SA2001.ISAImf = Nothing
            Dim openAs As Integer = 0
            GetSVGForDiagram = False

            objSAImf = SAApp.Lexus_Interface("isaimf")

            If Not objSAImf Is Nothing Then
                If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SAOpenDiagramDGX(ddid, openAs) Then
                    GetSVGForDiagram = False
                Else
                    If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SADiagramToSVG(openAs, strFileName) Then
                        GetSVGForDiagram = False

                    Else
                        GetSVGForDiagram = True
                    End If

                    If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SACloseDiagramDGX(openAs) Then
                    End If
                End If
                If System.Runtime.InteropServices.Marshal.ReleaseComObject(objSAImf) = 0 Then
                    objSAImf = Nothing
                End If
            End If
        End Function

        'check Out a definition with the given DDID. 
        Public Function CheckOut(ByVal ddid As Integer, ByVal strCheckOutMachName As String, ByRef strErrorMessage As String) As Boolean
            ' Calls SAFreezeOrCheckOut with 0 here and with 1 in CheckIn; True only when SA
            ' reports no error.
            Dim objSAImf As SA2001.ISAImf = Nothing
            CheckOut = False

            objSAImf = SAApp.Lexus_Interface("isaimf")

            If Not objSAImf Is Nothing Then
                If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SAFreezeOrCheckOut(ddid, 0) Then
                    CheckOut = False
                Else
                    CheckOut = True
                End If
            End If
        End Function

        'CheckIn a definition with the given ddid 
        Public Function CheckIn(ByVal ddid As Integer) As Boolean
            Dim objSAImf As SA2001.ISAImf = Nothing
            CheckIn = False
            objSAImf = SAApp.Lexus_Interface("isaimf")

            If Not objSAImf Is Nothing Then
                If SA2001.IMFERRORCODE.IMFERR_NOERROR <> objSAImf.SAFreezeOrCheckOut(ddid, 1) Then
                    CheckIn = False
                Else
                    CheckIn = True
                End If
            End If
        End Function

        'Generate XML for the definition using the SA 
        Private Function GenerateXMLForDefinition(ByVal DefinitionColl As SA2001.SAObjects) As String
            ' Builds one XML string from a collection of definitions: a UTF-16 declaration,
            ' <Class>, each definition's XML reshaped by STR_TEMPLATE_DEFN_VISIO, then </Class>.
            ' COM objects are released as they are used. An empty collection gives an empty
            ' string.
            Dim strVisioGeneralTemplateDefinition As String
            Dim objDefinition As Definition
            Dim strTempXML As String
            Dim ctcDefinitionXSLT As TemplateXMLCustomise
            Dim strDiagramXML As String

            GenerateXMLForDefinition = String.Empty
            If DefinitionColl.Count > 0 Then
                GenerateXMLForDefinition = STR_XML_DECLARATION_STRING + STR_XML_CLASS_START
                strVisioGeneralTemplateDefinition = SAApp.Lexus_GetExePath() + STR_TEMPLATE_DEFN_VISIO
                For Each objDefinition In DefinitionColl

                    ctcDefinitionXSLT = Nothing
                    strTempXML = String.Empty
                    objDefinition.GetXML(strTempXML)
                    ctcDefinitionXSLT = New TemplateXMLCustomise(strVisioGeneralTemplateDefinition, strTempXML)
                    strDiagramXML = ctcDefinitionXSLT.CustomiseXML.OuterXml
                    GenerateXMLForDefinition = GenerateXMLForDefinition + strDiagramXML

                    If Not objDefinition Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(objDefinition)
                    End If
                Next

                GenerateXMLForDefinition = GenerateXMLForDefinition + STR_XML_CLASS_END

                If Not DefinitionColl Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(DefinitionColl)
                End If
            End If
        End Function

        'Generate XML for the Diagram using te SA
        Private Function GenerateXMLForDiagram(ByVal DiagramColl As SA2001.SAObjects) As String
            ' Lists each diagram as an SADiagram element with Name, DDID, Class, Type and AuditID
            ' attributes inside <Class>, after the declaration, e.g. <Class><SADiagram Name="Main"
            ' DDID="12" Class="1" Type="4" .../></Class>.
            Dim objDiagram As Diagram

            Dim xmlDiagramDeclaration As Xml.XmlDeclaration
            Dim xmlDiagramDocument As Xml.XmlDocument
            Dim xmlDiagram As Xml.XmlElement
            Dim xmlElemDiagram As Xml.XmlElement

            GenerateXMLForDiagram = String.Empty
            If DiagramColl.Count > 0 Then
                xmlDiagramDocument = Nothing
                xmlDiagramDeclaration = Nothing
                xmlDiagram = Nothing

                xmlDiagramDocument = New Xml.XmlDocument()
                xmlDiagram = xmlDiagramDocument.CreateElement("Class")

                For Each objDiagram In DiagramColl
                    xmlElemDiagram = Nothing
                    xmlElemDiagram = xmlDiagramDocument.CreateElement("SADiagram")
                    xmlElemDiagram.SetAttribute("Name", objDiagram.name)
                    xmlElemDiagram.SetAttribute("DDID", objDiagram.ddId)
                    xmlElemDiagram.SetAttribute("Class", objDiagram.SAClass)
                    xmlElemDiagram.SetAttribute("Type", objDiagram.SAType)
                    xmlElemDiagram.SetAttribute("AuditID", objDiagram.AuditID)
                    xmlDiagram.AppendChild(xmlElemDiagram)

                    If Not objDiagram Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(objDiagram)
                    End If
                Next

                If Not DiagramColl Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(DiagramColl)
                End If

                GenerateXMLForDiagram = STR_XML_DECLARATION_STRING + STR_XML_CLASS_START
                ' InnerXml leaves out the helper element's own tags, so the constant start and end
                ' tags wrap only the children.
                GenerateXMLForDiagram = GenerateXMLForDiagram + xmlDiagram.InnerXml
                GenerateXMLForDiagram = GenerateXMLForDiagram + STR_XML_CLASS_END
            End If

        End Function

        Public Sub SetInterSave(ByVal bSave As Boolean)
            objPartVisBackEnd.InterSave() = bSave
        End Sub

        Public Function GetInterSave() As Boolean
            Return objPartVisBackEnd.InterSave()
        End Function

        Public Sub SetXTTmpPath(ByVal sTmp As String)
            objPartVisBackEnd.XTTmpPath() = sTmp
        End Sub

        Public Function GetXTTmpPath() As String
            Return objPartVisBackEnd.XTTmpPath()
        End Function

        Public Sub SetXTSavePath(ByVal sSave As String)
            objPartVisBackEnd.XTSavePath() = sSave
        End Sub

        Public Function GetXTSavePath() As String
            Return objPartVisBackEnd.XTSavePath()
        End Function

        Public Sub SetXTSessionID(ByVal sSessID As String)
            objPartVisBackEnd.XTSessionID() = sSessID
        End Sub

        Public Function GetXTSessionID() As String
            Return objPartVisBackEnd.XTSessionID()
        End Function

        Public Sub SetSaveFileName(ByVal sSave As String)
            objPartVisBackEnd.SaveFileName() = sSave
        End Sub

        Public Function GetSaveFileName() As String
            Return objPartVisBackEnd.SaveFileName()
        End Function

        Public Sub SetTimeEnabled(ByVal sTimeEnabled As String)
            objPartVisBackEnd.TimeEnabled() = sTimeEnabled
        End Sub

        Public Function GetTimeEnabled() As String
            Return objPartVisBackEnd.TimeEnabled()
        End Function

        Public Sub SetTmpPropName(ByVal sName As String)
            objPartVisBackEnd.TmpPropName() = sName
        End Sub

        Public Function GetTmpPropName() As String
            Return objPartVisBackEnd.TmpPropName()
        End Function

        Public Function Srvr_Err() As Integer
            Return objPartVisBackEnd.Srvr_Err()
        End Function

        Public Sub SetCmpFlag(ByVal iFl As Integer)
            objPartVisBackEnd.SetCmpFlag(iFl)
        End Sub

        Public Sub PopulateClctns(ByVal colObjs As Collection)
            objPartVisBackEnd.PopulateClctns(colObjs)
        End Sub

        Public Function Visualize(ByVal colLocal As Collection, ByRef sDNames As String, ByRef sDOpacity As String, ByRef sTimeProp As String, ByRef sTmeEnbled As String) As Integer
            ' Sets the compare flag to 2, loads colLocal, re-applies the current InterSave and
            ' SaveFileName values, then calls Visualize with the four ByRef strings and returns
            ' its code.
            Dim iRet As Integer

            objPartVisBackEnd.SetCmpFlag(2)
            objPartVisBackEnd.PopulateClctns(colLocal)

            objPartVisBackEnd.InterSave() = GetInterSave()
            objPartVisBackEnd.SaveFileName() = GetSaveFileName()
            iRet = objPartVisBackEnd.Visualize(sDNames, sDOpacity, sTimeProp, sTmeEnbled)
            Return iRet
        End Function

        Public Function GetSVGContent() As String
            Return objPartVisBackEnd.GetSVGContent()
        End Function

        'Get the SymbolTypes XML . The SymbolTypes XML info is used for dynamic rendering HTML properties. 
        Public Function GetSymbolTypesXML(ByVal diagramMinorType As Integer, ByVal symbolTypesOnCanvas As ArrayList, ByVal temporaryFolder As String, ByVal neededProperties As ArrayList) As XmlDocument
            ' Builds <MetaItems><DisplayedMetaItems/><NonDisplayedMetaItems/></MetaItems> and lets
            ' the two Update methods fill each branch for the diagram type and the symbol types on
            ' the canvas.
            Dim displayedMetaItemsElement As XmlElement
            Dim nonDisplayedMetaItemsElement As XmlElement
            Dim symbolTypesXMLDocument As XmlDocument = New XmlDocument()

            symbolTypesXMLDocument.AppendChild(symbolTypesXMLDocument.CreateElement("MetaItems"))
            displayedMetaItemsElement = symbolTypesXMLDocument.DocumentElement.AppendChild(symbolTypesXMLDocument.CreateElement("DisplayedMetaItems"))
            nonDisplayedMetaItemsElement = symbolTypesXMLDocument.DocumentElement.AppendChild(symbolTypesXMLDocument.CreateElement("NonDisplayedMetaItems"))
            'manipulate the variable symbolTypesXMLDocument, adding all metaItems to it inefficiently 2 times
            UpdateDisplayedMetaItemXML(displayedMetaItemsElement, diagramMinorType, temporaryFolder, symbolTypesOnCanvas, neededProperties)
            UpdateNonDisplayedMetaItemXML(nonDisplayedMetaItemsElement, diagramMinorType, temporaryFolder, symbolTypesOnCanvas, neededProperties)

            Return (symbolTypesXMLDocument)
        End Function

        'Appends the attributes for a symbol type to the given meta item  
        Private Sub AppendAttributesToSymbolMeta(ByVal metaItemElement As XmlElement, ByVal symbolMetaItem As MetaItem, ByVal diagramMinorTypeNumber As Integer)
            ' Adds the symbol type's drawing attributes from SAGetMetaItemInformation, plus
            ' HasDef, CreateDef and EditDef. A definition type of 0 means no definition, giving
            ' HasDef 0 and both flags 0. CreateDef is 1 only when both the definition type and the
            ' symbol type can be created in a diagram; creatable definitions with a non-creatable
            ' symbol give CreateDef 0.
            Dim editFlag As String = "0"
            Dim createFlag As String = "0"
            Dim dfnType As Integer
            Dim fillColour As Integer
            Dim fontColour As Integer
            Dim fontFlags As Integer
            Dim fontHeight As Integer
            Dim copyOnDrop As Integer
            Dim hasDefinition As Integer
            Dim penColour As Integer
            Dim penStyle As Integer

            Dim objSAImf As SA2001.ISAImf
            objSAImf = Me.SAApp.Lexus_Interface("isaimf")
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("TypeName")).Value = symbolMetaItem.TypeName
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("TypeNumber")).Value = symbolMetaItem.TypeNumber.ToString()
            Dim flags As Integer
            Dim symbolHeight As Integer
            Dim symbolWidth As Integer
            Dim textDrawFlags As Integer
            objSAImf.SAGetMetaItemInformation(diagramMinorTypeNumber, symbolMetaItem.TypeNumber, copyOnDrop, hasDefinition, symbolWidth, symbolHeight, fontFlags, fontHeight, penStyle, textDrawFlags, flags, penColour, fillColour, fontColour)

            ' Arrow and IsHier are written only when the value is 1; otherwise the attribute is
            ' absent.
            If copyOnDrop = 1 Then
                metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("Arrow")).Value = "1"
            End If

            If hasDefinition = 1 Then
                metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("IsHier")).Value = "1"
            End If

            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("SymbolWidth")).Value = symbolWidth.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("SymbolHeight")).Value = symbolHeight.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("FontFlags")).Value = fontFlags.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("FontHeight")).Value = fontHeight.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("PenStyle")).Value = penStyle.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("TextDrawFlags")).Value = textDrawFlags.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("StyleFlags")).Value = flags.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("PenColor")).Value = penColour.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("FillColor")).Value = fillColour.ToString()
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("FontColor")).Value = fontColour.ToString()
            ' Use EditDef and CreateDef if HasDef is true
            dfnType = GetDefinitionTypeForSymbol(symbolMetaItem.TypeNumber)

            If dfnType <> 0 Then
                editFlag = IIf(application.CanBeEdited(CLASS_DEFINITION, dfnType), "1", "0")
                createFlag = IIf(application.CanBeNewedInDiagram(CLASS_DEFINITION, dfnType), "1", "0")
                If createFlag = "1" Then
                    createFlag = IIf(application.CanBeNewedInDiagram(CLASS_SYMBOL, symbolMetaItem.TypeNumber), "1", "0")
                End If
            End If

            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("HasDef")).Value = IIf(dfnType = 0, "0", "1")
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("CreateDef")).Value = createFlag
            metaItemElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("EditDef")).Value = editFlag

        End Sub

        'Update the MetaItem with the Image from the encyclopedia for a display name only
        Private Sub UpdateMetaItemWithImage(ByVal metaItemElement As XmlElement, ByVal metaItem As MetaItem, ByVal temporaryFolder As String)
            ' Asks SA for the symbol type's diagram and menu image names. When either one exists,
            ' adds a MetaListItem named after the type with those images embedded.
            Dim buffer As Integer
            Dim diagramImageFilesTablename, menuImageFilesTablename As String
            Dim metaListItemElement As XmlElement
            Dim objSAImf As SA2001.ISAImf

            objSAImf = Me.SAApp.Lexus_Interface("isaimf")
            ' The same 255-character size is passed for both name buffers.
            buffer = 255
            diagramImageFilesTablename = String.Empty
            menuImageFilesTablename = String.Empty
            objSAImf.SAGetImageFileNames(CLASS_SYMBOL, metaItem.TypeNumber, diagramImageFilesTablename, buffer, menuImageFilesTablename, buffer)

            If diagramImageFilesTablename.Length <= 0 And menuImageFilesTablename.Length <= 0 Then
                Exit Sub
            End If

            metaListItemElement = metaItemElement.AppendChild(metaItemElement.OwnerDocument.CreateElement("MetaListItem"))
            metaListItemElement.Attributes.Append(metaListItemElement.OwnerDocument.CreateAttribute("Name")).Value = metaItem.TypeName

            If diagramImageFilesTablename.Length > 0 Then
                AppendImage(metaListItemElement, temporaryFolder, diagramImageFilesTablename, "DiagramImage")
            End If

            If menuImageFilesTablename.Length > 0 Then
                AppendImage(metaListItemElement, temporaryFolder, menuImageFilesTablename, "MenuImage")
            End If
        End Sub

        'Gets the displayed  name for a symbol type
        Public Function GetDisplayMetaProperty(ByVal symbolMetaItem As MetaItem) As MetaProperty
            ' Returns the last property, in the item's order, whose list has at least one entry
            ' with a diagram or menu image, or Nothing when none has one. For properties A (no
            ' images) and B (one entry with an image), B is returned.
            Dim symbolMetaProperty As MetaProperty = Nothing
            Dim currentMetaProperty As MetaProperty
            Dim currentListIndex As Integer

            Dim metaListItemElement As XmlElement

            For Each currentMetaProperty In symbolMetaItem.MetaProperties
                If (Not currentMetaProperty.List Is Nothing) Then
                    If (currentMetaProperty.List.ListCount > 0) Then
                        For currentListIndex = 1 To currentMetaProperty.List.ListCount
                            metaListItemElement = Nothing
                            If (currentMetaProperty.List.ListItemValueDiagramImage(currentListIndex) <> String.Empty Or currentMetaProperty.List.ListItemValueMenuImage(currentListIndex) <> String.Empty) Then
                                symbolMetaProperty = currentMetaProperty
                            End If
                        Next
                    End If
                End If
            Next
            Return symbolMetaProperty
        End Function

        ' Add the Camera data or picture to the symbol type XML 
        'This xml gets appended to renderSVG.xsl
        Private Sub UpdateXMLWithImageList(ByVal metaItemElement As XmlElement, ByVal symbolMetaItem As MetaItem, ByVal temporaryFolder As String, ByVal neededProperties As ArrayList)
            ' Writes MetaProperty, MetaList and one MetaListItem per list entry for the display
            ' property, embedding each entry's images, and records the property name in
            ' neededProperties. Nothing is added when the item has no property with images.
            Dim displayMetaProperty As MetaProperty = GetDisplayMetaProperty(symbolMetaItem)
            Dim listIndex As Integer
            Dim metaPropertyElement As XmlElement = Nothing
            Dim metaListElement As XmlElement = Nothing
            Dim metaListItemElement As XmlElement
            Dim hasImages As Boolean = False

            If (displayMetaProperty Is Nothing) Then
                Return
            End If

            metaPropertyElement = metaItemElement.AppendChild(metaItemElement.OwnerDocument.CreateElement("MetaProperty"))
            metaPropertyElement.Attributes.Append(metaPropertyElement.OwnerDocument.CreateAttribute("Name")).Value = displayMetaProperty.name
            metaListElement = metaPropertyElement.AppendChild(metaItemElement.OwnerDocument.CreateElement("MetaList"))
            metaListElement.Attributes.Append(metaItemElement.OwnerDocument.CreateAttribute("ListName")).Value = displayMetaProperty.List.ListName
            neededProperties.Add(displayMetaProperty.name)

            For listIndex = 1 To displayMetaProperty.List.ListCount
                metaListItemElement = metaListElement.AppendChild(metaItemElement.OwnerDocument.CreateElement("MetaListItem"))
                metaListItemElement.Attributes.Append(metaListItemElement.OwnerDocument.CreateAttribute("Name")).Value = displayMetaProperty.List.ListItemValue(listIndex)

                If displayMetaProperty.List.ListItemValueDiagramImage(listIndex) <> String.Empty Then
                    AppendImage(metaListItemElement, temporaryFolder, displayMetaProperty.List.ListItemValueDiagramImage(listIndex), "DiagramImage")
                End If

                If displayMetaProperty.List.ListItemValueMenuImage(listIndex) <> String.Empty Then
                    AppendImage(metaListItemElement, temporaryFolder, displayMetaProperty.List.ListItemValueMenuImage(listIndex), "MenuImage")
                End If

            Next
        End Sub

        'Add the Camera data or picture to the symbol type XML 
        Private Sub AppendImage(ByVal metaImage As XmlElement, ByVal temporaryFolder As String, ByVal fileTableImage As String, ByVal elementName As String)
            Dim metaItemImageElement As XmlElement
            Dim fileName As String

            ' The image element is attached before its content is filled, and its Name attribute
            ' receives the bare file name.
            metaItemImageElement = metaImage.AppendChild(metaImage.OwnerDocument.CreateElement(elementName))
            fileName = AppendImagesToXML(metaItemImageElement, temporaryFolder, fileTableImage)
            metaItemImageElement.Attributes.Append(metaItemImageElement.OwnerDocument.CreateAttribute("Name")).Value = fileName
        End Sub

        'Returns a Base64Encoded Image and the file path 
        Private Function AppendImagesToXML(ByVal imageElement As XmlElement, ByVal temporaryFolder As String, ByVal filesTableFileName As String) As String
            ' Embeds the image as base64 in a CDATA section. It reads the file from disk when the
            ' path exists, otherwise exports it from the encyclopedia files table into
            ' temporaryFolder under its bare name. The bare name is returned even when neither
            ' source worked, leaving the element empty; C:\img\pump.png returns pump.png.
            Dim imageInFileSystem As String
            Dim filesTableFi As System.IO.FileInfo = New System.IO.FileInfo(filesTableFileName)

            'Get these images from the files table 
            imageInFileSystem = filesTableFi.Name
            If File.Exists(filesTableFileName) Then
                Dim binaryData() As Byte = System.IO.File.ReadAllBytes(filesTableFileName)
                Dim Base64String As String = Convert.ToBase64String(binaryData)

                imageElement.AppendChild(imageElement.OwnerDocument.CreateCDataSection(Base64String))
            ElseIf (GetFile(temporaryFolder & imageInFileSystem, filesTableFileName)) Then
                Dim binaryData() As Byte = System.IO.File.ReadAllBytes(temporaryFolder & imageInFileSystem)
                Dim Base64String As String = Convert.ToBase64String(binaryData)

                imageElement.AppendChild(imageElement.OwnerDocument.CreateCDataSection(Base64String))
            End If
            Return imageInFileSystem
        End Function

        ' Converts the Image file to a string of base64 encoded bytes in the imageFormat requested, "ImageFormat" has the properties BMP, GIF,JPEG, PNG, TIFF, WMF.
        Private Function ImageToString(ByVal imagePath As String, ByVal imgFormat As ImageFormat) As String
            ' Re-encodes the image in imgFormat before base64, so the output can differ from the
            ' file's own bytes.
            Dim image As System.Drawing.Image
            Dim binaryData() As Byte
            Dim imageStream As MemoryStream
            image = System.Drawing.Image.FromFile(imagePath)
            imageStream = New MemoryStream()
            image.Save(imageStream, imgFormat)
            binaryData = imageStream.ToArray
            Return Convert.ToBase64String(binaryData)
        End Function

        ' Pass the Workspace ID in order to retrieve a subtree of symbols and diagrams for an Enterprise Thread.  This allows multiple usage of the encyclopedia with Background diagrams under the same enterprise architecture.
        Public Function SetWorkspaceID(ByVal workspaceId As Integer) As Integer
            Return SAApp.Lexus_Encyclopedia.SetWorkspaceID(workspaceId)
        End Function

        'Get the set workspaceid and return it.  The default is 1 (Enterprise Architects Workspace).
        Public Function GetWorkspaceID() As Integer
            Return SAApp.Lexus_Encyclopedia.GetWorkspaceID()
        End Function

        Public Function GetWorkspaceTree() As String
            Return SAApp.Lexus_Encyclopedia.GetWorkspaceTree()
        End Function

        Public Function GetWorkspaceName() As String
            Return SAApp.Lexus_Encyclopedia.GetWorkspaceName()
        End Function

        Public Function IsEncyWorkspaceEnabled() As Boolean
            Return SAApp.Lexus_Encyclopedia.IsEncyWorkspaceEnabled()
        End Function
    End Class

    ''' <summary>
    ''' Reshapes diagram XML according to a template file. The template's elements, read in document
    ''' order, decide which input elements are kept and which of their attributes are copied; a
    ''' non-empty template attribute value is a value the input element must have to be kept. Output
    ''' elements are attached under the matching parent already written, found by tag name and
    ''' SAObjId.
    ''' </summary>
    Private Class TemplateXMLCustomise
        'TemplateFileName - This is the Customised Template file,
        Const STR_DIAGRAM As String = "SADiagram"
        'holds the reader for the Customised Template XML file
        Private XMLReaderInstance As XmlReader
        'Holds the Generated (XSLT Transformed) XML document
        Private XMLDOMWriter As XmlDocument
        ''' <summary>
        ''' Parsed input, set by the XmlDocument constructor or parsed from strInputXML in
        ''' CustomiseXML.
        ''' </summary>
        Private XMLDOMDiagram As XmlDocument = Nothing
        'Holds the Depth level of the Node
        Private CurrentDepthLevel As Integer
        'Holds the Parent Nodes
        Private Nodename As ArrayList
        'Holds the template file name
        Private strTemplateFile As String
        Private strInputXML As String = Nothing
        ''' <summary>
        ''' Property names put back after filtering by AppendNeededAttributes; when this is Nothing,
        ''' that step is skipped.
        ''' </summary>
        Private propertiesToIgnore As ArrayList = Nothing

        Public Sub New(ByVal strTemplateFile As String, ByVal strdataXML As String)
            Me.strTemplateFile = strTemplateFile
            strInputXML = strdataXML
        End Sub

        Public Sub New(ByVal strTemplateFile As String, ByVal inputDocument As XmlDocument)
            Me.strTemplateFile = strTemplateFile
            XMLDOMDiagram = inputDocument
        End Sub

        Public Property IgnoreProperties() As ArrayList
            Get
                Return propertiesToIgnore
            End Get
            Set(ByVal Value As ArrayList)
                propertiesToIgnore = Value
            End Set
        End Property

        ''' <summary>
        ''' Moves the navigator to the input element's parent and looks for output elements with the
        ''' same tag. A single candidate is taken as is; otherwise the one whose SAObjId equals the
        ''' parent's is chosen. Returns Nothing when there is no parent or no match. The navigator
        ''' is left on the parent.
        ''' </summary>
        Private Function FindParentNode(ByVal childNavigator As XPath.XPathNavigator) As XmlElement
            Dim iElement As Integer = 0
            Dim bFound As Boolean = False

            Dim currXMLNavigator As XPath.XPathNavigator
            Dim currXMLNodeList As XmlNodeList
            Dim strparentSAObjId As String = String.Empty
            Dim strchildSAObjId As String = String.Empty
            Dim strEmpty As String = String.Empty

            bFound = childNavigator.MoveToParent()
            If bFound Then
                currXMLNodeList = XMLDOMWriter.GetElementsByTagName(childNavigator.Name)

                If currXMLNodeList.Count = 1 Then
                    Return currXMLNodeList.Item(0)
                Else
                    For iElement = 0 To currXMLNodeList.Count - 1
                        currXMLNavigator = currXMLNodeList.Item(iElement).CreateNavigator
                        strparentSAObjId = String.Empty
                        strchildSAObjId = String.Empty
                        strparentSAObjId = childNavigator.GetAttribute(SADiagramObject.STR_DDID, strEmpty)
                        strchildSAObjId = currXMLNavigator.GetAttribute(SADiagramObject.STR_DDID, strEmpty)
                        If strparentSAObjId.Equals(strchildSAObjId) Then
                            Return currXMLNodeList.Item(iElement)
                        End If
                    Next
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' For every input element with the template element's name, builds an output element and
        ''' copies attributes through ReadAttributesValues. When that accepts the element, the first
        ''' one becomes the document root and later ones go under their parent. The parent's tag
        ''' must appear in the names recorded for the depth above, so SASymbol is attached only if
        ''' that entry contains SADiagram.
        ''' </summary>
        Private Sub ReadAttributeofElements(ByVal strNodeElement As String, ByRef rootXMLElement As XmlElement)
            Dim iElement As Integer = 0
            Dim bFound As Boolean = False
            Dim currXMLElement As XmlElement
            Dim ParentXMLElement As XmlElement
            Dim CurrentNodeList As XmlNodeList
            Dim strCurrNodeName As String

            Dim currXMLNavigator As XPath.XPathNavigator

            bFound = False
            strCurrNodeName = String.Empty

            CurrentNodeList = XMLDOMDiagram.GetElementsByTagName(strNodeElement)
            ' Loop through the nodes in the collection
            For iElement = 0 To CurrentNodeList.Count - 1
                currXMLNavigator = CurrentNodeList.Item(iElement).CreateNavigator
                currXMLElement = XMLDOMWriter.CreateElement(strNodeElement)

                bFound = ReadAttributesValues(currXMLNavigator, currXMLElement)
                If bFound Then

                    ' rootXMLElement is ByRef, so once the first accepted element becomes the
                    ' document root, CustomiseXML's variable points at it for all later elements.
                    If rootXMLElement Is Nothing Then
                        XMLDOMWriter.AppendChild(currXMLElement)
                        rootXMLElement = currXMLElement
                    Else
                        ParentXMLElement = FindParentNode(currXMLNavigator)
                        If Not ParentXMLElement Is Nothing Then
                            strCurrNodeName = Nodename.Item(CurrentDepthLevel - 1)
                            ' Contains does a substring test on the comma-joined names, e.g.
                            ' SADiagram,SADefinition.
                            If strCurrNodeName.Contains(CurrentNodeList.Item(iElement).ParentNode.Name) Then
                                ParentXMLElement.AppendChild(currXMLElement)
                            End If
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Walks the template element's attributes on the shared reader. An empty template value
        ''' copies the input's attribute when that is non-empty. A non-empty template value is a
        ''' filter: the input must equal it, or the element is rejected. A template SAPrpName of
        ''' Name keeps SAProperty elements named Name and drops all others.
        ''' </summary>
        Private Function ReadAttributesValues(ByVal currXMLNavigator As XPath.XPathNavigator, ByVal currXMLElement As XmlElement) As Boolean
            Dim strAttributeValue As String
            Dim bNext As Boolean = True
            Dim strEmpty As String = String.Empty

            ' This moves the shared reader onto the attributes; CustomiseXML's next Read continues
            ' from there to the next node.
            bNext = XMLReaderInstance.MoveToFirstAttribute()
            While bNext
                If XMLReaderInstance.NodeType = XmlNodeType.Attribute Then
                    strAttributeValue = currXMLNavigator.GetAttribute(XMLReaderInstance.Name, strEmpty)
                    '//if the attribute is not empty then set the Attriute
                    If strAttributeValue.Length > 0 And XMLReaderInstance.Value = String.Empty Then
                        currXMLElement.SetAttribute(XMLReaderInstance.Name, strAttributeValue)
                    Else
                        If XMLReaderInstance.Value <> String.Empty Then
                            '//Check for the attribute value to add, if not then skip that element.
                            If XMLReaderInstance.Value = strAttributeValue Then
                                currXMLElement.SetAttribute(XMLReaderInstance.Name, strAttributeValue)
                                ReadAttributesValues = True
                            Else
                                ReadAttributesValues = False
                                Return ReadAttributesValues
                            End If
                        End If
                    End If
                End If
                bNext = XMLReaderInstance.MoveToNextAttribute()
            End While
            ReadAttributesValues = True
            Return ReadAttributesValues
        End Function

        ''' <summary>
        ''' For each name in IgnoreProperties, finds SAProperty elements with that name under the
        ''' input symbols and copies each into the output symbol with the same SAObjId, when that
        ''' symbol lacks such a property. ImportNode with deep False copies the element and its
        ''' attributes but not its children.
        ''' </summary>
        Private Sub AppendNeededAttributes(ByVal outputDocument As XmlDocument, ByVal inputDocument As XmlDocument)
            If IgnoreProperties Is Nothing Then
                Return
            End If

            Dim properyName As String
            Dim strXPath As String
            Dim propertyNodes As XmlNodeList
            Dim propertyNode As XmlElement
            Dim currentAttributeItem As XmlAttribute
            Dim currentSymbolID As String
            Dim currentSymbolNode As XmlNode
            Dim querry As String

            For Each properyName In IgnoreProperties
                strXPath = "Class/SADiagram/SASymbol/SAProperty[@SAPrpName=""" & properyName & """]"
                propertyNodes = inputDocument.SelectNodes(strXPath)
                For Each propertyNode In propertyNodes
                    currentSymbolID = String.Empty
                    currentAttributeItem = propertyNode.ParentNode.Attributes("SAObjId")
                    If currentAttributeItem IsNot Nothing Then
                        currentSymbolID = currentAttributeItem.Value
                    End If

                    If Not currentSymbolID = String.Empty Then
                        querry = "Class/SADiagram/SASymbol[@SAObjId=""" & currentSymbolID & """]"
                        currentSymbolNode = outputDocument.SelectSingleNode(querry)

                        If currentSymbolNode IsNot Nothing Then
                            querry = "SAProperty[@SAPrpName=""" & properyName & """]"
                            If currentSymbolNode.SelectSingleNode(querry) Is Nothing Then
                                currentSymbolNode.AppendChild(outputDocument.ImportNode(propertyNode, False))
                            End If
                        End If
                    End If
                Next
            Next

        End Sub

        ''' <summary>
        ''' Streams the template with an XmlReader, recording for each depth the element names seen
        ''' there, with siblings joined by commas. For every template element it copies the matching
        ''' input elements into the output, then AppendNeededAttributes puts back the ignored
        ''' properties. Returns an empty document when there is no input.
        ''' </summary>
        Public Function CustomiseXML() As XmlDocument
            Dim tmpXmlReaderSettings As New XmlReaderSettings
            Dim XMLParentNode As XmlElement = Nothing

            ' Fragment conformance lets the template contain more than one top-level element.
            tmpXmlReaderSettings.ConformanceLevel = ConformanceLevel.Fragment
            tmpXmlReaderSettings.IgnoreWhitespace = True
            tmpXmlReaderSettings.IgnoreComments = True

            ' In VB a Nothing string compares equal to String.Empty, so the document constructor
            ' passes this check only because XMLDOMDiagram is set.
            If strInputXML = String.Empty And XMLDOMDiagram Is Nothing Then
                Return New XmlDocument
            End If

            XMLReaderInstance = XmlReader.Create(strTemplateFile, tmpXmlReaderSettings)
            XMLDOMWriter = New XmlDocument
            Nodename = New ArrayList

            If XMLDOMDiagram Is Nothing Then
                XMLDOMDiagram = New XmlDocument
                XMLDOMDiagram.LoadXml(strInputXML)
            End If

            XMLReaderInstance.Read()

            While (Not XMLReaderInstance.EOF)
                Dim NodeType As XmlNodeType
                NodeType = XMLReaderInstance.NodeType
                Select Case NodeType
                    Case XmlNodeType.Element
                        Dim parentnode As String

                        ' When an entry already exists for this depth, the sibling's name is
                        ' appended to it: SADiagram then SADefinition at depth 1 gives
                        ' SADiagram,SADefinition.
                        CurrentDepthLevel = XMLReaderInstance.Depth
                        'This condition is to handle the instance when two elements at the same depth in the node tree have the same parent and read attributes for each separately before going to the next child
                        If Nodename.Count > 0 And Nodename.Count = CurrentDepthLevel + 1 Then
                            If Nodename(CurrentDepthLevel).Equals("") Then
                                Nodename.Add(XMLReaderInstance.Name)
                            Else
                                parentnode = String.Empty
                                parentnode = Nodename(CurrentDepthLevel) & "," & XMLReaderInstance.Name
                                Nodename(CurrentDepthLevel) = parentnode
                            End If
                        Else
                            Nodename.Add(XMLReaderInstance.Name)
                        End If
                        '//Read Element and it's attributes and if matched write the attributes to the Xml Doc.
                        ReadAttributeofElements(XMLReaderInstance.Name, XMLParentNode)
                End Select

                XMLReaderInstance.Read()
            End While
            XMLReaderInstance.Close()

            ' Runs after the whole template has been applied, so properties are only added to
            ' symbols that already made it into the output.
            AppendNeededAttributes(XMLDOMWriter, XMLDOMDiagram)

            Return XMLDOMWriter
        End Function

    End Class

End Class
