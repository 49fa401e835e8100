' Exercises the service managers against a WebCoreHost copied into a fresh temporary folder and
' bound to a free port. xUnit builds a new instance for each test, so each test gets its own
' folder and port. Each test hooks StatusChanged into a shared list and drives the manager through
' Toggle and Stop. It then compares the events seen so far, as one comma-separated string, through
' Events. Dispose kills any host still running from the folder.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports CommonAPI
Imports WelroVo.Core
Imports Xunit

Public Class ServiceManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Typed as Object, so the property assignments made on it are bound late and checked only when
    ''' they run.
    ''' </summary>
    Private ReadOnly settings As Object = AppConfiguration.GetInstance()
    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly port As Integer = FreePort()
    Private ReadOnly statuses As New List(Of ServiceStatus)

    Public Sub New()
        ' The stand-in WebCoreHost, listening on a free port, serves as the program of each kind.
        File.Copy(Path.Combine(StubFolder("WebCoreHost"), "WebCoreHost.exe"), Path.Combine(folder, "WebCoreHost.exe"))
        ' The config's url key points the copied host at this test's port, so the host holds that
        ' port while it runs; the tests observe this through IsAvailable.
        File.WriteAllText(Path.Combine(folder, "WebCoreHost.exe.config"), "<configuration><appSettings><add key=""url"" value=""http://localhost:" & port & "/""/></appSettings></configuration>")
        settings.ServerAddress = "http://localhost"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after every test, passed or failed, so a host left running does not keep the
        ' folder's executable or the port in use.
        Call New Management.WindowsManager().KillProcess("WebCoreHost.exe", folder)
    End Sub

    Private Function Events() As String
        ' String.Join writes each status by its enum name, e.g. Starting then Running gives
        ' "Starting,Running"; clearing afterwards makes each check cover only the calls since the
        ' previous one.
        Events = String.Join(",", statuses)
        statuses.Clear()
    End Function

    Private Function Serve(prefix As String) As String
        ' Fetches the path from the address NetworkHelper builds for localhost and this port; a
        ' reply such as 404 surfaces as a WebException from WebClient.
        Return New WebClient().DownloadString(NetworkHelper.GetIpAddress("localhost", port) & prefix)
    End Function

    <Fact>
    Public Sub ServiceManagerStartsAnInstalledServiceAndKillsIt()
        Dim service As New JaltavelService With {.Name = "WelroVo Tray"}
        service.Applications.Add(New JaltavelServiceApp With {.Name = "WelroVo Tray", .Executable = "WebCoreHost.exe", .PhysicalPath = folder})
        Dim payload As New JaltavelPayload
        payload.Services.Add(service)
        payload.Install(True, False, False, False)
        settings.WinServicePath = folder
        Dim manager As New ServiceManager(folder, "WebCoreHost.exe", "WelroVo Tray")
        AddHandler manager.StatusChanged, Sub(s) statuses.Add(s)
        Assert.False(manager.IsServiceRunning())
        Assert.True(manager.Toggle())
        Assert.Equal("Starting,Running", Events())
        Assert.True(manager.IsServiceRunning())
        ' Stopping through Toggle reports Running once more before Stopping and Stopped.
        Assert.True(manager.Toggle())
        Assert.Equal("Running,Stopping,Stopped", Events())
        Assert.Equal(ServiceStatus.Stopped, manager.Status)
        Assert.False(manager.IsServiceRunning())
        manager.Toggle()
        ' Stop on a running service kills it instead, adding Running, Killing and Killed after
        ' Toggle's Starting and Running.
        manager.Stop()
        Assert.Equal("Starting,Running,Running,Killing,Killed", Events())
        ' Toggle returns False both for an executable name not present in the folder and for an
        ' empty folder.
        Assert.False(New ServiceManager(folder, "WelroVoTray.exe", "WelroVo Tray").Toggle())
        Assert.False(New ServiceManager("", "WebCoreHost.exe", "WelroVo Tray").Toggle())
        payload.Uninstall(False)
    End Sub

    <Fact>
    Public Sub OwinManagerRunsWebCoreHostAndItsInvoices()
        Directory.CreateDirectory(Path.Combine(folder, "Invoices"))
        ' One invoice, a.xml with status 1, is seeded for the host to read back through
        ' GetInvoices.
        File.WriteAllText(Path.Combine(folder, "Invoices", "JaltavelData.db"), "[{""fileName"":""a.xml"",""status"":1}]")
        settings.WebServicePath = folder
        settings.WebServicePort = port.ToString()
        Dim manager As New OwinManager(folder, "WebCoreHost.exe", "WelroVoOwin")
        AddHandler manager.StatusChanged, Sub(s) statuses.Add(s)
        Assert.True(manager.Toggle())
        Assert.Equal("Starting,Running", Events())
        ' The process being up is not enough; IsAvailable turning False shows the host now holds
        ' the port, so the wait covers its start-up.
        WaitFor(Function() manager.IsServiceRunning() AndAlso Not manager.IsAvailable())
        manager.Stop()
        ' Stop raises only Stopping here, so the test waits for the port to be released instead of
        ' for an event.
        Assert.Equal("Stopping", Events())
        WaitFor(Function() manager.IsAvailable())
        Assert.False(manager.IsServiceRunning())
        ' A host that ended on its own is stopped too, and the next Toggle starts it.
        Assert.True(manager.Toggle())
        WaitFor(Function() Not manager.IsAvailable())
        Call New Management.WindowsManager().KillProcess("WebCoreHost.exe", folder)
        ' The host was already killed from outside, yet Stop still just raises Stopping without
        ' failing.
        manager.Stop()
        Assert.Equal("Starting,Running,Stopping", Events())
        Assert.True(manager.Toggle())
        WaitFor(Function() Not manager.IsAvailable())
        Assert.Equal(1, CInt(CObj(manager.GetInvoices().Single()).status))
        Assert.True(manager.UpdateInvoice("a.xml", 4))
        ' UpdateInvoice returns False for a file name absent from the invoice list.
        Assert.False(manager.UpdateInvoice("b.xml", 4))
        Assert.Equal(4, CInt(CObj(manager.GetInvoices().Single()).status))
        Assert.True(manager.Toggle())
        Assert.Equal("Starting,Running,Stopping,Stopped", Events())
        WaitFor(Function() Not manager.IsServiceRunning())
        ' Once the host has stopped, GetInvoices yields an empty sequence.
        Assert.Empty(manager.GetInvoices())
    End Sub

    <Fact>
    Public Sub OwinManagerNeedsItsProgramAndAFreePort()
        Dim manager As New OwinManager(folder, "WebCoreHost.exe", "WelroVoOwin")
        settings.WebServicePort = port.ToString()
        settings.WebServicePath = ""
        Assert.False(manager.Toggle())
        settings.WebServicePath = folder
        ' Holding the configured port with a loopback listener makes IsAvailable False and leaves
        ' Toggle failing with status Unavailable.
        Dim held As New TcpListener(IPAddress.Loopback, port)
        held.Start()
        Assert.False(manager.IsAvailable())
        Assert.False(manager.Toggle())
        Assert.Equal(ServiceStatus.Unavailable, manager.Status)
        held.Stop()
    End Sub

    <Fact>
    Public Sub WebServiceManagerStartsAndStopsTheSite()
        Dim site As New JaltavelSite
        site.Applications.Add(New JaltavelWebApp With {.Name = "WelroVo"})
        Dim payload As New JaltavelPayload
        payload.Sites.Add(site)
        Dim manager As New WebServiceManager(folder, "", "WelroVo")
        AddHandler manager.StatusChanged, Sub(s) statuses.Add(s)
        ' Before the payload is installed Toggle returns False and raises no event; the later
        ' check holds only the two events from the installed site.
        Assert.False(manager.Toggle())
        payload.Install(True, False, False, False)
        Assert.True(manager.Toggle())
        Assert.True(manager.Toggle())
        ' Starting and stopping the site raise one event each, with no Running or Stopping in
        ' between.
        Assert.Equal("Starting,Stopped", Events())
        payload.Uninstall(False)
    End Sub

    <Fact>
    Public Sub NotificationManagerServesTheSrcFolder()
        settings.ServerAddress = "localhost"
        settings.ServerPort = port
        Dim manager As New NotificationManager("", "", "Notifications")
        AddHandler manager.StatusChanged, Sub(s) statuses.Add(s)
        ' The manager serves on ServerPort, so IsAvailable is True before Toggle and False while
        ' it runs.
        Assert.True(manager.IsAvailable())
        manager.Toggle()
        Assert.Equal("Starting,Running", Events())
        Assert.True(manager.IsServiceRunning())
        Assert.False(manager.IsAvailable())
        ' Served content must equal src/JaltavelData.db under the base directory, and an unknown
        ' path must come back as HTTP 404.
        Assert.Equal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "src", "JaltavelData.db")), Serve("/JaltavelData.db"))
        Dim missing = Assert.Throws(Of WebException)(Function() Serve("/missing.html"))
        Assert.Equal(HttpStatusCode.NotFound, CType(missing.Response, HttpWebResponse).StatusCode)
        manager.Toggle()
        ' Stopping this manager raises Stopped twice.
        Assert.Equal("Stopped,Stopped", Events())
        Assert.False(manager.IsServiceRunning())
        settings.ServerAddress = "notifications.test"
        ' With this ServerAddress the start fails, reporting Starting then Error.
        manager.Toggle()
        Assert.Equal("Starting,Error", Events())
    End Sub
End Class
