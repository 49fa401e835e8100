' Stand-in for the remote services, on 127.0.0.1:  mono RemoteServices.exe PORT FOLDER
' The TaxCore API keeps its state in FOLDER: the pending commands (commands.json, a JSON list of
' objects with a commandId), the encryption certificate (encryption.cer) and the audit packages
' it receives (audit-N.json). A token from api/v3/sdc/token must come in the
' TaxCoreAuthenticationToken header of every other TaxCore call.
' The licence servers (api/licence/register, api/licence/post) always refuse.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module RemoteServices
    Private folder As String
    Private ReadOnly tokens As New HashSet(Of String)

    Sub Main(args As String())
        folder = args(1)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim status = 200
            Dim reply As Object
            Try
                reply = Answer(context.Request, status)
            Catch ex As Exception
                status = 500
                reply = ex.Message
            End Try
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            Dim body = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(reply))
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Function Answer(request As HttpListenerRequest, ByRef status As Integer) As Object
        Dim path = request.Url.AbsolutePath
        If path.EndsWith("/api/licence/register") OrElse path.EndsWith("/api/licence/post") Then
            status = 403
            Return "Licence refused"
        End If
        If path = "/api/v3/sdc/token" Then
            Dim token = Guid.NewGuid().ToString("N")
            tokens.Add(token)
            Return New With {.token = token, .expiresAt = Date.UtcNow.AddHours(8)}
        End If
        If Not tokens.Contains(If(request.Headers("TaxCoreAuthenticationToken"), "")) Then
            status = 401
            Return "Invalid token"
        End If
        Dim commandsFile = IO.Path.Combine(folder, "commands.json")
        Dim commands = If(File.Exists(commandsFile), JArray.Parse(File.ReadAllText(commandsFile)), New JArray)
        Select Case True
            Case path = "/api/v3/sdc/commands" AndAlso request.HttpMethod = "GET"
                Return commands
            Case path.StartsWith("/api/v3/sdc/commands/") AndAlso request.HttpMethod = "PUT"
                Dim command = commands.FirstOrDefault(Function(c) CStr(c("commandId")) = path.Substring(21))
                If command Is Nothing Then
                    status = 404
                    Return False
                End If
                command.Remove()
                File.WriteAllText(commandsFile, commands.ToString())
                Return True
            Case path = "/api/v3/encryption-certificate"
                Return Convert.ToBase64String(File.ReadAllBytes(IO.Path.Combine(folder, "encryption.cer")))
            Case path = "/api/v3/sdc/audit" AndAlso request.HttpMethod = "POST"
                Dim audit = New StreamReader(request.InputStream).ReadToEnd()
                Dim id = Directory.GetFiles(folder, "audit-*.json").Length + 1
                File.WriteAllText(IO.Path.Combine(folder, "audit-" & id & ".json"), JObject.Parse(audit).ToString())
                Return New With {.auditId = id}
            Case path = "/api/v3/sdc/status" AndAlso request.HttpMethod = "PUT"
                File.WriteAllText(IO.Path.Combine(folder, "online.txt"), Date.UtcNow.ToString("o"))
                Return True
        End Select
        status = 404
        Return "Not found"
    End Function
End Module
