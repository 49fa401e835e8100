' Checks, each on its own, the settings singleton, the network helpers, service lookup, the debug
' log and JSON parsing. Any setting name can be read or written through late binding on the
' settings object. The tests pin down which lookups ignore case and which do not.
Imports System.Net
Imports System.Net.Sockets
Imports WelroVo.Core
Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub NamesIgnoreCaseAndUnknownNamesReadNothing()
        Dim settings = AppConfiguration.GetInstance()
        settings.ServerAddress = "localhost"
        ' Writing the name in another case overwrites the same entry rather than adding a second
        ' one.
        settings.serveraddress = "127.0.0.1"
        Assert.Same(settings, AppConfiguration.GetInstance())
        Assert.Equal("127.0.0.1", AppConfiguration.GetInstance().SERVERADDRESS)
        ' An unknown name reads as Nothing instead of raising a missing-member error.
        Assert.Null(settings.NoSuchSetting)
    End Sub

    <Fact>
    Public Sub HasKeyMatchesCaseButGetKeyDoesNot()
        Dim settings As AppConfiguration.DynamicSettings = AppConfiguration.GetInstance()
        CObj(settings).WebServicePort = "8095"
        ' HasKey compares names exactly, while GetKey finds WebServicePort under any casing and
        ' returns Nothing for an unknown name.
        Assert.True(settings.HasKey("WebServicePort"))
        Assert.False(settings.HasKey("webserviceport"))
        Assert.Equal("8095", settings.GetKey("WEBSERVICEPORT"))
        Assert.Null(settings.GetKey("NoSuchSetting"))
    End Sub
End Class

Public Class NetworkHelperTests
    <Theory>
    <InlineData("*", "http://localhost:80")>
    <InlineData("example.test", "http://example.test:80")>
    <InlineData("http://example.test", "http://example.test:80")>
    Public Sub GetIpAddressJoinsHostAndPort(host As String, expected As String)
        Assert.Equal(expected, NetworkHelper.GetIpAddress(host, "80"))
    End Sub

    <Fact>
    Public Sub APortIsAvailableUnlessHeldOnAnAddress()
        ' Port 0 lets the system choose a free port, which is read back from the bound endpoint.
        Dim held As New TcpListener(IPAddress.Loopback, 0)
        held.Start()
        Dim port = CType(held.LocalEndpoint, IPEndPoint).Port
        Assert.False(NetworkHelper.IsPortAvailable(port))
        held.Stop()
        Assert.True(NetworkHelper.IsPortAvailable(port))
        ' Past the connections, a listener on every address (0.0.0.0) does not count.
        Dim any As New TcpListener(IPAddress.Any, port)
        any.Start()
        Assert.False(NetworkHelper.IsPortAvailable(port))
        ' With True the wildcard listener is ignored, so the same port reads as available.
        Assert.True(NetworkHelper.IsPortAvailable(port, True))
        any.Stop()
    End Sub
End Class

Public Class ServiceEnvironmentTests
    <Fact>
    Public Sub FindsServicesByNameOrTypeAndAddsInstancesOnce()
        Dim environment = ServiceEnvironment.GetInstance()
        Assert.Same(environment, ServiceEnvironment.GetInstance())
        Assert.Equal("WelroVoTray.exe", environment.GetService("foxhound").Executable)
        Assert.Equal("WebCoreHost.exe", environment.GetService(ServiceEnvironment.ServiceType.OwinWebService).Executable)
        Assert.Null(environment.GetService(ServiceEnvironment.ServiceType.Desktop))
        ' A second instance whose name differs only in case does not replace the first, and
        ' Instances ignores case, so site still finds /srv/a.
        environment.AddService("Site", "/srv/a", "a.exe", "a.config", ServiceEnvironment.ServiceType.IisWebService)
        environment.AddService("SITE", "/srv/b", "b.exe", "b.config", ServiceEnvironment.ServiceType.Other)
        Assert.Equal("/srv/a", environment.Instances("site").Path)
    End Sub
End Class

Public Class LoggingAndJsonTests
    <Fact>
    Public Sub WriteLineKeepsHistory()
        Debug.WriteLine("card inserted")
        ' Only the end is compared: the " >> " separator, the message and a newline; whatever
        ' precedes the separator is not checked.
        Assert.EndsWith(" >> card inserted" & Environment.NewLine, Debug.LogHistory.ToString())
    End Sub

    Public Class Invoice
        Public Property fileName As String
        Public Property status As Integer
    End Class

    <Fact>
    Public Sub DeserializesJson()
        Dim invoice = JSONHelper.Deserialize(Of Invoice)("{""fileName"":""a.xml"",""status"":4}")
        Assert.Equal("a.xml", invoice.fileName)
        Assert.Equal(4, invoice.status)
        ' Text that is not JSON throws instead of yielding an empty object.
        Assert.ThrowsAny(Of Exception)(Function() JSONHelper.Deserialize(Of Invoice)("not json"))
    End Sub
End Class
