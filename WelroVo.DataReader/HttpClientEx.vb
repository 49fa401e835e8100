' Posts a licence request to the update server as JSON and returns the reply body as text, or an
' empty string on any failure. The request model types are nested in this class, and the extended
' model adds machine and location fields to the base one.
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Public Class HttpClientEx

    ''' <summary>
    ''' Base address of the update server, ending with a slash.
    ''' </summary>
    Public Shared Property UpdaterAddress As String = "https://test.example/updater/"

    Public Function GetUpdate(mdl As LicenceRequestModel) As String
        Dim response As String = ""
        Using requestHandler As New WebRequestHandler()
            Dim baseAddressServer As String = UpdaterAddress
            ' These ServicePointManager settings apply to the whole process, not just this client.
            ' Assigning Tls12 alone replaces any other enabled protocols for every later
            ' connection.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.DefaultConnectionLimit = 9999

            Using client = New HttpClient(requestHandler)
                ' A call that takes longer than five seconds throws, and the Catch below turns
                ' that into an empty result.
                client.Timeout = TimeSpan.FromSeconds(5)
                client.BaseAddress = New Uri(baseAddressServer)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))

                Try
                    Dim bffObject As String = JsonConvert.SerializeObject(mdl, Formatting.Indented)
                    ' The string passed here is absolute, so BaseAddress is not used to resolve
                    ' it. Result blocks until the reply arrives, and the status code is not
                    ' checked, so whatever body comes back is used.
                    Dim resp As HttpResponseMessage = client.PostAsync(baseAddressServer & "api/licence/post", New StringContent(JsonConvert.SerializeObject(mdl), Encoding.UTF8, "application/json")).Result
                    If resp IsNot Nothing Then
                        If resp.Content IsNot Nothing Then
                            Dim content As String = resp.Content.ReadAsStringAsync.Result
                            If content <> "" Then
                                ' Every double quote is removed, not only the outer pair, so a
                                ' JSON string reply "abc" becomes abc.
                                response = content.Replace("""", "")
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
                client.Dispose()
            End Using
        End Using
        Return response
    End Function

    ''' <summary>
    ''' Newtonsoft uses the property names as they stand, so these lower-case names are the JSON
    ''' keys that get sent.
    ''' </summary>
    Public Interface ILicenceRequestModel
        Property clientId As String
        Property companyId As String
        Property branchId As String
        Property uid As String
        Property key As String
        Property iv As String
    End Interface

    ''' <summary>
    ''' Because it is nested, outside code refers to it as HttpClientEx.LicenceRequestModel.
    ''' </summary>
    Public Class LicenceRequestModel
        Implements ILicenceRequestModel
        Public Property clientId As String Implements ILicenceRequestModel.clientId
        Public Property companyId As String Implements ILicenceRequestModel.companyId
        Public Property branchId As String Implements ILicenceRequestModel.branchId
        Public Property uid As String Implements ILicenceRequestModel.uid
        Public Property key As String Implements ILicenceRequestModel.key
        Public Property iv As String Implements ILicenceRequestModel.iv
    End Class

    ''' <summary>
    ''' When an instance is passed to GetUpdate, SerializeObject works from the runtime type, so
    ''' these extra fields are sent as well.
    ''' </summary>
    Public Class ExtendedLicenceRequestModel
        Inherits LicenceRequestModel

        Public Property environmentUrl As String
        Public Property computerName As String
        Public Property operatingSystem As String
        Public Property tin As String
        Public Property address As String
        Public Property location As String
        Public Property district As String
    End Class

End Class
