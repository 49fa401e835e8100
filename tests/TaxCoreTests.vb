' Tests the commander against the RemoteServices program, which is started once per test class on
' a free loopback port with its state in a new folder. Each test's constructor points the shared
' ApiAddress at that server and takes a fresh token. It also rewrites commands.json with pending
' commands c1 and c2, so a test that blanks the token or executes a command does not affect the
' next one. The class joins the "card" collection, so the card is in its reader with the
' configured PIN.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq
Imports WelroVo.Core
Imports WelroVo.DataReader
Imports Xunit

''' <summary>
''' The remote-services stand-in on a free port of 127.0.0.1, with its state in a new folder.
''' </summary>
Public Class RemoteServices
    Implements IDisposable

    Public ReadOnly Folder As String = NewFolder()
    Public ReadOnly Address As String
    Private ReadOnly process As Process

    Public Sub New()
        Dim port = FreePort()
        Address = "http://127.0.0.1:" & port & "/"
        process = StartStub("RemoteServices", "RemoteServices.exe", port.ToString(), Folder)
        ' Waits until the server has bound its port, so the first request does not race its
        ' start-up.
        WaitFor(Function() Not NetworkHelper.IsPortAvailable(port, True))
    End Sub

    Public Function NewToken() As String
        ' Reads the token field from the JSON returned by the token endpoint.
        Return JObject.Parse(New WebClient().DownloadString(Address & "api/v3/sdc/token"))("token")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
    End Sub
End Class

<Collection("card")>
Public Class TaxCoreTests
    Implements IClassFixture(Of RemoteServices)

    Private ReadOnly server As RemoteServices
    Private ReadOnly commander As New TaxAuthorityCommander

    Public Sub New(server As RemoteServices)
        Me.server = server
        AppConfiguration.GetInstance().PIN = Card.PIN
        TaxAuthorityCommander.ApiAddress = server.Address
        TaxAuthorityCommander.Token = server.NewToken()
        ' Rewritten before every test because executing a command removes it from the server's
        ' pending list.
        File.WriteAllText(Path.Combine(server.Folder, "commands.json"), "[{""commandId"":""c1"",""type"":1},{""commandId"":""c2"",""type"":2}]")
    End Sub

    <Fact>
    Public Sub GetsPendingCommandsOnlyWithAToken()
        ' With a valid token GetCommands returns the JSON array of pending commands; with an empty
        ' token it returns an empty string instead of failing.
        Assert.Equal({"c1", "c2"}, JArray.Parse(commander.GetCommands()).Select(Function(c) CStr(c("commandId"))))
        TaxAuthorityCommander.Token = ""
        Assert.Equal("", commander.GetCommands())
    End Sub

    <Fact>
    Public Sub NoTokenWithoutTheCertificateInTheUserStore()
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
        End Using
        TaxAuthorityCommander.Token = ""
        Assert.Equal("", commander.GetToken())
    End Sub

    <Fact>
    Public Sub AnExecutedCommandIsNoLongerPending()
        ' Reporting c1 as executed returns the text true, after which only c2 is pending.
        Assert.Equal("true", commander.SendCommandExecuted("c1"))
        Assert.Equal({"c2"}, JArray.Parse(commander.GetCommands()).Select(Function(c) CStr(c("commandId"))))
    End Sub

    <Fact>
    Public Sub GetsTheEncryptionCertificate()
        File.WriteAllBytes(Path.Combine(server.Folder, "encryption.cer"), Card.Certificate)
        ' The certificate comes back as a JSON string: the Base64 of the file's bytes inside
        ' double quotes.
        Assert.Equal("""" & Convert.ToBase64String(Card.Certificate) & """", commander.GetCertificate())
    End Sub

    <Fact>
    Public Sub SubmitsAnAuditPackage()
        Dim reply = commander.SubmitAudit(New TaxCore.AuditPackage With {.key = "a2V5", .iv = "aXY=", .payload = "cGF5bG9hZA=="})
        Dim id = JObject.Parse(reply)("auditId")
        ' The server keeps the package as audit-<auditId>.json in its folder, with key and payload
        ' as sent.
        Dim stored = JObject.Parse(File.ReadAllText(Path.Combine(server.Folder, "audit-" & CStr(id) & ".json")))
        Assert.Equal("cGF5bG9hZA==", CStr(stored("payload")))
        Assert.Equal("a2V5", CStr(stored("key")))
    End Sub

    <Fact>
    Public Sub NotifiesOnline()
        Assert.Equal("true", commander.NotifyOnline())
        ' The server records the online notice by creating online.txt in its folder.
        Assert.True(File.Exists(Path.Combine(server.Folder, "online.txt")))
    End Sub

    <Fact>
    Public Sub TheLicenceServerRefusesUpdates()
        HttpClientEx.UpdaterAddress = server.Address & "updater/"
        Dim client As New HttpClientEx
        Assert.Equal("Licence refused", client.GetUpdate(New HttpClientEx.LicenceRequestModel With {.uid = "WLRV7Q2X"}))
        Assert.Equal("Licence refused", client.GetUpdate(New HttpClientEx.ExtendedLicenceRequestModel With {.uid = "WLRV7Q2X", .tin = "100200300"}))
        ' Points the shared UpdaterAddress at a port with no listener; the failed request yields
        ' an empty string, not an exception.
        HttpClientEx.UpdaterAddress = "http://127.0.0.1:" & FreePort() & "/updater/"
        Assert.Equal("", client.GetUpdate(New HttpClientEx.LicenceRequestModel))
    End Sub
End Class
