' Wraps blocking HTTP calls to the tax authority's SDC endpoints and to a licence registration
' endpoint, and returns each raw response body as a string. The shared Token is filled by GetToken
' and sent as the TaxCoreAuthenticationToken header by GetCommands, SendCommandExecuted,
' GetCertificate, SubmitAudit and NotifyOnline, so GetToken must succeed first or those calls send
' an empty header value. Each method builds its own handler and HttpClient, sets process-wide
' ServicePointManager options, and waits on tasks with .Result. Every method but NotifyOnline
' swallows exceptions and then returns an empty or partial result.
Imports System.Dynamic
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json

Public Class TaxAuthorityCommander

    ''' <summary>
    ''' Cached authentication token shared by all instances; empty means not yet obtained. Once set,
    ''' GetToken returns it unchanged, so it is never refreshed by the code here.
    ''' </summary>
    Public Shared Property Token As String = ""

    ''' <summary>
    ''' Subject name that LoadMyCertificate matches in the current user's store; used by GetToken
    ''' and RegisterSDC.
    ''' </summary>
    Public Shared Property cn As String = "ZR63 Rcl Syst d.o.o."

    ''' <summary>
    ''' Base address of the TaxCore API, ending with a slash.
    ''' </summary>
    Public Shared Property ApiAddress As String = "https://api.sandbox.suf.purs.gov.rs/"

    ''' <summary>
    ''' Finds certificates in the CurrentUser "My" store whose subject name contains cn; validOnly
    ''' True drops certificates that fail chain validation. Returns the first match, or Nothing when
    ''' none is found. The parameter shadows the shared cn property.
    ''' </summary>
    Private Function LoadMyCertificate(cn As String) As X509Certificate2
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.OpenExistingOnly)
        Dim certCollection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySubjectName, cn, True)
        store.Close()
        If certCollection.Count > 0 Then Return certCollection(0)
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the cached Token when present; otherwise attaches the store certificate and GETs
    ''' api/v3/sdc/token. Returns empty when no certificate is found or when the request or parsing
    ''' fails.
    ''' </summary>
    Public Function GetToken() As String
        If Not String.IsNullOrEmpty(Token) Then
            Return Token
        End If
        Token = ""

        'POST /api/v3/sdc/headquarters
        If Not String.IsNullOrEmpty(Token) Then
            Return Token
        End If
        Token = ""

        Dim esdc As New ESDCFixture
        Dim data = esdc.ExportCertificate(AppConfiguration.GetInstance.PIN)

        Dim cert As X509Certificate2 = LoadMyCertificate(cn)
        If cert Is Nothing Then Return Token
        cert.SetPinForPrivateKey(AppConfiguration.GetInstance.PIN)
        Dim key = cert.PrivateKey

        Dim temps = key.ToXmlString(False)

        Using handler As New WebRequestHandler()
            ' Manual makes the handler present only the certificates added to ClientCertificates.
            handler.ClientCertificateOptions = ClientCertificateOption.Manual
            handler.ClientCertificates.Add(cert)

            Dim uri = ApiAddress
            ' These ServicePointManager settings are process-wide and apply to connections opened
            ' after this point, including those from other methods.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.Expect100Continue = True
            ServicePointManager.DefaultConnectionLimit = 9999

            Using client = New HttpClient(handler)
                client.BaseAddress = New Uri(uri)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                ' Only this call limits the wait to 5 seconds; the other methods keep HttpClient's
                ' default timeout.
                client.Timeout = TimeSpan.FromSeconds(5)
                Try
                    Dim resp As String = client.GetStringAsync(uri + "api/v3/sdc/token").Result

                    ' Late-bound access to the "token" member needs the JSON to contain that
                    ' field; if it is missing, the access throws and Token stays empty.
                    Dim data1 As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(resp)
                    Token = data1.token
                Catch ex As Exception
                End Try

                client.Dispose()
            End Using
        End Using


        Return Token
    End Function


    ''' <summary>
    ''' POSTs uid, serialNumber, a fixed companyId and clientId 1 to the configured CloudService
    ''' address. It uses the store certificate, not the ESDCFixture export. It returns the body for
    ''' any HTTP status, or empty if the call throws.
    ''' </summary>
    Public Function RegisterSDC() As String
        Dim resp As String = ""

        Dim esdc As New ESDCFixture
        Using handler As New WebRequestHandler()
            handler.ClientCertificateOptions = ClientCertificateOption.Manual

            handler.ClientCertificates.Add(LoadMyCertificate(cn))

            Dim uri As String = AppConfiguration.GetInstance().CloudService
            ServicePointManager.SecurityProtocol = 3072
            ServicePointManager.Expect100Continue = True
            ServicePointManager.DefaultConnectionLimit = 9999

            Using client = New HttpClient(handler)
                client.BaseAddress = New Uri(uri)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                Try
                    Dim data1 As Object = New ExpandoObject
                    data1.uid = AppConfiguration.GetInstance().UID
                    data1.companyId = "Unregistered"
                    data1.clientId = 1

                    data1.serialNumber = AppConfiguration.GetInstance().SerialNumber

                    resp = client.PostAsync(uri + "/api/licence/register", New StringContent(JsonConvert.SerializeObject(data1, Newtonsoft.Json.Formatting.Indented), Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync.Result
                Catch ex As Exception
                End Try

                client.Dispose()
            End Using
        End Using

        Return resp
    End Function


    ''' <summary>
    ''' Builds the client certificate from the bytes ESDCFixture exports with the configured PIN and
    ''' GETs the pending commands. An error status makes GetStringAsync throw, so the result is
    ''' empty.
    ''' </summary>
    Public Function GetCommands() As String
        Dim resp As String = ""

        Dim esdc As New ESDCFixture
        Dim data = esdc.ExportCertificate(AppConfiguration.GetInstance.PIN)
        Dim cert As New X509Certificate2(data)
        Using handler As New WebRequestHandler()
            handler.ClientCertificateOptions = ClientCertificateOption.Manual
            handler.ClientCertificates.Add(cert)

            Dim uri = ApiAddress
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.Expect100Continue = True
            ServicePointManager.DefaultConnectionLimit = 9999

            Using client = New HttpClient(handler)
                client.BaseAddress = New Uri(uri)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                ' Reads Token at call time; if GetToken has not succeeded, the header is sent with
                ' an empty value.
                client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", Token)

                Try
                    resp = client.GetStringAsync(uri + "api/v3/sdc/commands").Result
                Catch ex As Exception
                End Try

                client.Dispose()
            End Using
        End Using

        Return resp
    End Function

    ''' <summary>
    ''' PUTs the JSON literal true to mark one command as executed, with no client certificate
    ''' attached. commandId is appended unencoded, so it must already be a valid path segment.
    ''' </summary>
    Public Function SendCommandExecuted(commandId As String) As String
        Dim resp As String = ""

        Using handler As New WebRequestHandler()

            Dim uri = ApiAddress
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.Expect100Continue = True
            ServicePointManager.DefaultConnectionLimit = 9999

            Using client = New HttpClient(handler)
                client.BaseAddress = New Uri(uri)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", Token)

                Try
                    resp = client.PutAsync(uri + "api/v3/sdc/commands/" + commandId, New StringContent("true", Encoding.Default, "application/json")).Result.Content.ReadAsStringAsync().Result
                    ' Returning inside the Try still leaves both Using blocks, which dispose the
                    ' client and handler.
                    Return resp

                Catch ex As Exception
                End Try

                client.Dispose()
            End Using
        End Using

        Return resp
    End Function

    ''' <summary>
    ''' GETs the encryption certificate document with only the token header and no client
    ''' certificate. It returns empty on an error status or on failure.
    ''' </summary>
    Public Function GetCertificate() As String
        Dim resp As String = ""

        Using handler As New WebRequestHandler()

            Dim uri = ApiAddress
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.Expect100Continue = True
            ServicePointManager.DefaultConnectionLimit = 9999

            Using client = New HttpClient(handler)
                client.BaseAddress = New Uri(uri)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", Token)

                Try
                    resp = client.GetStringAsync(uri + "api/v3/encryption-certificate").Result
                Catch ex As Exception
                End Try

                client.Dispose()
            End Using
        End Using

        Return resp
    End Function

    ''' <summary>
    ''' PostAsJsonAsync serializes audit with the default JSON formatter from
    ''' System.Net.Http.Formatting. Any status's body is kept when it is non-empty, so the caller
    ''' must inspect the content to tell success from rejection.
    ''' </summary>
    Public Function SubmitAudit(audit As TaxCore.AuditPackage) As String
        Dim resp As String = ""

        Dim esdc As New ESDCFixture
        Dim data = esdc.ExportCertificate(AppConfiguration.GetInstance.PIN)
        Dim cert As New X509Certificate2(data)
        Using handler As New WebRequestHandler()
            handler.ClientCertificateOptions = ClientCertificateOption.Manual
            handler.ClientCertificates.Add(cert)

            Dim uri = ApiAddress
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.Expect100Continue = True
            ServicePointManager.DefaultConnectionLimit = 9999

            Using client = New HttpClient(handler)
                client.BaseAddress = New Uri(uri)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", Token)


                Try
                    Dim response As HttpResponseMessage = client.PostAsJsonAsync(uri + "api/v3/sdc/audit", audit).Result
                    If response IsNot Nothing Then
                        If response.Content IsNot Nothing Then
                            Dim responseString As String = response.Content.ReadAsStringAsync().Result
                            If responseString <> "" Then
                                resp = responseString
                            End If
                        End If
                    End If

                Catch ex As Exception
                End Try

                client.Dispose()
            End Using
        End Using

        Return resp
    End Function

    ''' <summary>
    ''' Reports online status by PUTting true to api/v3/sdc/status. There is no Try, so network
    ''' errors and timeouts propagate to the caller. A non-OK status is not treated as failure; only
    ''' OK is logged, and the body is returned either way.
    ''' </summary>
    Public Function NotifyOnline() As String
        Dim esdc As New ESDCFixture
        Dim data = esdc.ExportCertificate(AppConfiguration.GetInstance.PIN)
        Dim cert As New X509Certificate2(data)
        Using handler As New WebRequestHandler()
            handler.ClientCertificateOptions = ClientCertificateOption.Manual
            handler.ClientCertificates.Add(cert)

            Dim uri = ApiAddress
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.Expect100Continue = True
            ServicePointManager.DefaultConnectionLimit = 9999

            Using client = New HttpClient(handler)
                client.BaseAddress = New Uri(uri)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", TaxAuthorityCommander.Token)

                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                ' With Nothing as the encoding, StringContent falls back to UTF-8.
                Dim response As HttpResponseMessage = client.PutAsync(uri + "api/v3/sdc/status", New StringContent("true", Nothing, "application/json")).Result

                If response.StatusCode = HttpStatusCode.OK Then
                    Debug.WriteLine("NotifyOnline: OK")
                End If

                Return response.Content.ReadAsStringAsync().Result
            End Using
        End Using
    End Function
End Class
