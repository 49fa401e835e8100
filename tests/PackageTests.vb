' Tests packaging and installing end to end, with the server URL pointed at a local folder. Each
' package is a zip built in that folder. DownloadLogic extracts it under the program's
' files/extracted folder and loads its payload into the shared currentPayload, which the install
' methods then read. The constructor points the program's base folder and the install folders at
' test folders, so every install lands where the tests can inspect it.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports CommonAPI
Imports CommonAPI.Management
Imports Newtonsoft.Json
Imports WelroVo.Core
Imports Xunit

Public Class PackageTests
    Private Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly settings As Object = AppConfiguration.GetInstance()
    ''' <summary>
    ''' Packages are written here, and serverURL points at this folder, so downloads read from it.
    ''' </summary>
    Private ReadOnly cloud As String = NewFolder()

    Public Sub New()
        ' The program runs from its own folder, whose name ends with a separator as a program's
        ' does (the test host's does not).
        Environment.CurrentDirectory = Base
        ' The base folder is changed through a non-public AppDomain property read by reflection.
        Dim setup As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        ' Trimming and then appending leaves exactly one trailing slash, whether Base had one or
        ' not.
        setup.ApplicationBase = Base.TrimEnd("/"c) & "/"
        settings.WebServicePath = NewFolder()
        settings.WinServicePath = NewFolder()
        ' These are the values that the packaged PIN and UID mappings receive on install.
        settings.PIN = "1234"
        settings.UID = "WLRV7Q2X"
        GlobalConfiguration.AppState.serverURL = cloud
        WebHelper.FoxHoundSourcePath = Path.Combine(Base, "WelroVoTray.exe")
    End Sub

    ''' <summary>
    ''' A package in the cloud folder: data.json, the payload's PayloadConfig and a data folder
    ''' holding an application folder with one file.
    ''' </summary>
    Private Function Package(name As String, type As WebHelper.ProjectType, dataFolder As String) As CloudFile
        Dim folder = NewFolder()
        Dim payload = New WebHelper(type).JaltavelPayload
        File.WriteAllText(Path.Combine(folder, "data.json"), payload.Serialize())
        Dim config As New PayloadConfig
        ' Every mapping starts as packaged; after the self-hosted install the first five hold
        ' setting and device values, and only Port keeps packaged.
        For Each key In {"PIN", "UID", "Manufacturer", "Model", "SerialNumber", "Port"}
            config.Mappings.Add(New PayloadConfigMap With {.Key = key, .Value = "packaged"})
        Next
        File.WriteAllText(Path.Combine(folder, "WelroVo_Owin.config"), config.Serialize())
        Directory.CreateDirectory(Path.Combine(folder, "data", dataFolder))
        ' Each index.html holds its application folder's name, so a test can tell which
        ' application was copied where.
        File.WriteAllText(Path.Combine(folder, "data", dataFolder, "index.html"), dataFolder)
        ' CreateFromDirectory zips the folder's contents without the folder itself, so data.json
        ' sits at the archive's root.
        ZipFile.CreateFromDirectory(folder, Path.Combine(cloud, name))
        Return New CloudFile With {.Name = name}
    End Function

    Private Function Load(name As String, type As WebHelper.ProjectType, dataFolder As String) As DownloadLogic
        ' Assigning to the function name sets its return value, so this DownloadLogic is what Load
        ' returns after the next line runs.
        Load = New DownloadLogic(1, Nothing)
        ' The install methods read the shared currentPayload, so Load must run before any of them.
        DownloadLogic.currentPayload = Load.ExtractAndLoad(Path.Combine(cloud, Package(name, type, dataFolder).Name))
    End Function

    Private Shared Sub AssertFolders(folder As String, ParamArray names As String())
        Assert.All(names, Sub(name) Assert.True(Directory.Exists(Path.Combine(folder, name))))
    End Sub

    <Fact>
    Public Sub SyncDownloadsAndLoadsThePackage()
        Dim project = Package("WebCoreHost.zip", WebHelper.ProjectType.DesktopInstallation, "WebCoreHost")
        Dim logic As New DownloadLogic(1, Nothing)
        Dim completed As New Threading.ManualResetEventSlim
        Dim reported As CloudFile = Nothing
        Dim status As CloudManager.CloudTransactionStatus
        ' The handler records the status and file, then sets the event that the test waits on for
        ' up to ten seconds.
        AddHandler logic.DownloadComplete, Sub(s, file)
                                               status = s
                                               reported = file
                                               completed.Set()
                                           End Sub
        ' Cleared so that the name checked below can only come from this Sync.
        DownloadLogic.currentPayload = Nothing
        logic.Sync(project)
        Assert.True(completed.Wait(10000))
        Assert.Same(project, reported)
        Assert.Equal("WebCoreHost", DownloadLogic.currentPayload.Name)
        Assert.Equal(CloudManager.CloudTransactionStatus.OK, status)
        DownloadLogic.currentPayload = Nothing
        ' SyncLocal returns the payload directly, and its first application names the packaged
        ' config file.
        Assert.Equal("WelroVo_Owin.config", logic.SyncLocal(project).Applications(0).Config)
        ' A missing file, and below a file that is not a zip, give Nothing rather than an
        ' exception.
        Assert.Null(logic.ExtractAndLoad(Path.Combine(cloud, "missing.zip")))
        File.WriteAllText(Path.Combine(cloud, "note.zip"), "not a package")
        Assert.Null(logic.ExtractAndLoad(Path.Combine(cloud, "note.zip")))
        ' A failed download, or a file that is no package, is reported as an error.
        For Each name In {"missing.zip", "note.zip"}
            completed.Reset()
            logic.Sync(New CloudFile With {.Name = name})
            Assert.True(completed.Wait(10000))
            Assert.Equal(CloudManager.CloudTransactionStatus.Error, status)
        Next
        ' Status is read without waiting, so SyncLocal must raise DownloadComplete before it
        ' returns.
        logic.SyncLocal(New CloudFile With {.Name = "missing.zip"})
        Assert.Equal(CloudManager.CloudTransactionStatus.Error, status)
        ' The extracted folder is the program's own, whatever the current folder.
        Dim elsewhere = NewFolder()
        Directory.CreateDirectory(Path.Combine(elsewhere, "files", "extracted"))
        File.WriteAllText(Path.Combine(elsewhere, "files", "extracted", "keep.txt"), "")
        Environment.CurrentDirectory = elsewhere
        Assert.Equal("WebCoreHost", logic.ExtractAndLoad(Path.Combine(cloud, project.Name)).Name)
        Environment.CurrentDirectory = Base
        ' keep.txt survives, so extracting neither cleared nor wrote into the current folder's
        ' files/extracted.
        Assert.True(File.Exists(Path.Combine(elsewhere, "files", "extracted", "keep.txt")))
        Assert.True(File.Exists(Path.Combine(Base, "files", "extracted", "data.json")))
    End Sub

    <Fact>
    Public Sub InstallsTheSelfHostedApp()
        Load("self.zip", WebHelper.ProjectType.DesktopInstallation, "WebCoreHost")
        DownloadLogic.InstallSelfHostedApp()
        Dim folder As String = settings.WebServicePath
        ' index.html lies directly in WebServicePath, so the contents of data/WebCoreHost are
        ' copied rather than the folder itself.
        Assert.Equal("WebCoreHost", File.ReadAllText(Path.Combine(folder, "index.html")))
        ' Only this install is checked for Commands; the web site and service tests look for
        ' Audit, Invoices and Logs.
        AssertFolders(folder, "Audit", "Invoices", "Logs", "Commands")
        Dim config = JsonConvert.DeserializeObject(Of PayloadConfig)(File.ReadAllText(Path.Combine(Base, "files", "extracted", "WelroVo_Owin.config")))
        ' The config in files/extracted now names WebCoreHost.exe.config, the file the self-hosted
        ' host reads its url from. Its mappings hold PIN 1234 and UID WLRV7Q2X from the settings,
        ' three fixed device values, and Port still packaged.
        Assert.Equal("WebCoreHost.exe.config", config.FileName)
        Assert.Equal({"1234", "WLRV7Q2X", "JALTAVEL", "WelroVo", "18-001-0001", "packaged"}, config.Mappings.Select(Function(m) m.Value))
        ' The seed database is copied, an empty one replaced and a full one kept.
        Dim database = Path.Combine(folder, "Invoices", "JaltavelData.db")
        ' The seed comes from the src folder beside the program.
        Dim seed = File.ReadAllText(Path.Combine(Base, "src", "JaltavelData.db"))
        Assert.Equal(seed, File.ReadAllText(database))
        File.WriteAllText(database, "")
        DownloadLogic.CreateDatabase()
        Assert.Equal(seed, File.ReadAllText(database))
        ' A file holding one record, a.xml with status 1, counts as full and survives
        ' CreateDatabase.
        File.WriteAllText(database, "[{""fileName"":""a.xml"",""status"":1}]")
        DownloadLogic.CreateDatabase()
        Assert.Contains("a.xml", File.ReadAllText(database))
    End Sub

    <Fact>
    Public Sub InstallsTheWebSite()
        Load("web.zip", WebHelper.ProjectType.WebServiceInstallation, "WelroVo").Install()
        Assert.True(New WebManager().doesSiteExists("WelroVo"))
        Dim folder As String = settings.WebServicePath
        Assert.Equal("WelroVo", File.ReadAllText(Path.Combine(folder, "index.html")))
        AssertFolders(folder, "Audit", "Invoices", "Logs")
        DownloadLogic.currentPayload.Uninstall(False)
    End Sub

    <Fact>
    Public Sub InstallsAndUninstallsTheWindowsService()
        Load("service.zip", WebHelper.ProjectType.WindowsServiceInstallation, "JALTAVEL WelroVo Tray")
        ' The service is looked up by the name the payload gives it, which differs from the data
        ' folder copied into WinServicePath.
        DownloadLogic.InstallWindowsService()
        Assert.True(New WindowsManager().CheckIsInstalled("Northbridge WelroVo Tray"))
        Assert.Equal("JALTAVEL WelroVo Tray", File.ReadAllText(Path.Combine(settings.WinServicePath, "index.html")))
        ' Installing rewrote data.json under files/extracted/data with WinServicePath as the
        ' application's physical path.
        Dim written = JsonConvert.DeserializeObject(Of JaltavelPayload)(File.ReadAllText(Path.Combine(Base, "files", "extracted", "data", "data.json")))
        Assert.Equal(settings.WinServicePath, written.Services(0).Applications(0).PhysicalPath)
        AssertFolders(settings.WinServicePath, "Audit", "Invoices", "Logs")
        ' After uninstalling, CheckIsInstalled must turn False again.
        DownloadLogic.UninstallWindowsService()
        Assert.False(New WindowsManager().CheckIsInstalled("Northbridge WelroVo Tray"))
    End Sub
End Class

Public Class WebHelperTests
    <Fact>
    Public Sub BuildsThePayloadOfEachKind()
        Dim settings = AppConfiguration.GetInstance()
        settings.WebServicePath = "/srv/webcore"
        settings.WinServicePath = "/srv/tray"
        WebHelper.WelroVoOwinSourcePath = ""
        WebHelper.FoxHoundSourcePath = "/build/tray/WelroVoTray.exe"
        Dim desktop = New WebHelper(WebHelper.ProjectType.DesktopInstallation, True).JaltavelPayload
        Assert.Equal("WebCoreHost", desktop.Name)
        Assert.Equal("1.0.0.0", desktop.Version)
        Assert.Equal({"WebCoreHost", "", "/srv/webcore", ""}, {desktop.Applications(0).Name, desktop.Applications(0).Executable, desktop.Applications(0).PhysicalPath, desktop.Applications(0).Source})
        ' With the executable's versions, a file that has one gives it.
        WebHelper.WelroVoOwinSourcePath = GetType(JsonConvert).Assembly.Location
        desktop = New WebHelper(WebHelper.ProjectType.DesktopInstallation, True).JaltavelPayload
        ' Any assembly with a file version serves; Newtonsoft.Json's is used here. The application
        ' takes that file version, its Source becomes the file's folder, and the payload's version
        ' moves off 1.0.0.0.
        Assert.Equal(FileVersionInfo.GetVersionInfo(WebHelper.WelroVoOwinSourcePath).FileVersion, desktop.Applications(0).Version)
        Assert.NotEqual("1.0.0.0", desktop.Version)
        Assert.Equal(Path.GetDirectoryName(WebHelper.WelroVoOwinSourcePath), desktop.Applications(0).Source)
        ' Built from the same file, the service payload gets the same version.
        WebHelper.FoxHoundSourcePath = WebHelper.WelroVoOwinSourcePath
        Dim versioned = New WebHelper(WebHelper.ProjectType.WindowsServiceInstallation, True).JaltavelPayload
        Assert.Equal(desktop.Version, versioned.Services(0).Applications(0).Version)
        WebHelper.FoxHoundSourcePath = "/build/tray/WelroVoTray.exe"
        Dim service = New WebHelper(WebHelper.ProjectType.WindowsServiceInstallation).JaltavelPayload
        Assert.Equal("Northbridge WelroVo Tray", service.Services(0).Applications(0).Name)
        ' The service's physical path comes from WinServicePath, and the source path is split into
        ' its folder and executable name.
        Assert.Equal({"/srv/tray", "/build/tray", "WelroVoTray.exe"}, {service.Services(0).Applications(0).PhysicalPath, service.Services(0).Applications(0).Source, service.Services(0).Applications(0).Executable})
        Dim web = New WebHelper(WebHelper.ProjectType.WebServiceInstallation).JaltavelPayload
        Assert.Equal("WelroVo", web.Sites(0).Applications(0).Name)
        Assert.Equal("WelroVo.config", web.Sites(0).Applications(0).Config)
        ' A web-service payload lists its site under Sites and leaves Applications empty.
        Assert.Empty(web.Applications)
    End Sub

    Public Class Invoice
        Public Property fileName As String
    End Class

    <Fact>
    Public Sub GetsTextAndJsonOverHttp()
        Dim folder = NewFolder()
        File.WriteAllText(Path.Combine(folder, "invoice.json"), "{""fileName"":""a.xml""}")
        File.WriteAllText(Path.Combine(folder, "note.txt"), "plain text")
        Dim server As New WelroVo.WebServer.Server
        Dim port = FreePort()
        server.start(IPAddress.Loopback, port, 4, folder, "files")
        Dim host = "http://127.0.0.1:" & port
        Dim helper As New WebHelper(WebHelper.ProjectType.WebServiceInstallation)
        Assert.Equal("{""fileName"":""a.xml""}", helper.Send(host, "invoice.json", ""))
        ' Send returns a body only when it parses as JSON; plain text gives Nothing, both as a
        ' string and typed.
        Assert.Null(helper.Send(host, "note.txt", ""))
        Assert.Equal("a.xml", helper.Send(Of Invoice)(host, "invoice.json", "").fileName)
        Assert.Null(helper.Send(Of Invoice)(host, "note.txt", ""))
        Assert.Equal("plain text", helper.GetString(host, "note.txt", ""))
        Assert.Equal("a.xml", helper.Get(Of Invoice)(host, "invoice.json", "").fileName)
        ' On text that is not JSON, Get(Of Integer) gives 0, the default, while GetString returns
        ' any body unchanged.
        Assert.Equal(0, helper.Get(Of Integer)(host, "note.txt", ""))
        server.stop()
        ' With the server stopped, Send and GetString return Nothing instead of throwing.
        Assert.Null(helper.Send(host, "invoice.json", ""))
        Assert.Null(helper.GetString(host, "invoice.json", ""))
    End Sub

    <Fact>
    Public Sub GetStringAndGetSendBasicCredentials()
        Dim host = "http://127.0.0.1:" & FreePort()
        ' The listener demands Basic authentication, so a request without credentials is
        ' challenged before the handler sees it.
        Dim listener As New HttpListener With {.AuthenticationSchemes = AuthenticationSchemes.Basic}
        listener.Prefixes.Add(host & "/")
        listener.Start()
        Task.Run(Sub()
                     ' Exactly two requests are served, one for each helper call below, and each
                     ' echoes the received user and password in fileName.
                     For i = 1 To 2
                         Dim context = listener.GetContext()
                         Dim user = CType(context.User.Identity, HttpListenerBasicIdentity)
                         Dim body = Text.Encoding.UTF8.GetBytes("{""fileName"":""" & user.Name & ":" & user.Password & """}")
                         context.Response.OutputStream.Write(body, 0, body.Length)
                         context.Response.Close()
                     Next
                 End Sub)
        Dim helper As New WebHelper(WebHelper.ProjectType.WebServiceInstallation)
        ' The helper sends USERNAME and PASSWORD as its credentials, for GetString and Get alike.
        Assert.Equal("{""fileName"":""USERNAME:PASSWORD""}", helper.GetString(host, "invoice.json", ""))
        Assert.Equal("USERNAME:PASSWORD", helper.Get(Of Invoice)(host, "invoice.json", "").fileName)
        listener.Stop()
    End Sub
End Class
