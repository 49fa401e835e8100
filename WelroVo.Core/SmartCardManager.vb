' Reads a certificate exported from a smart-card fixture, either virtual or real as chosen at
' construction. It turns the subject fields and matching extensions into a readable text summary
' while filling a SmartCardInfo and the shared AppConfiguration. CheckSmartCard drives GetInfo and
' maps its result to CardStatus, Status and a StatusChanged event: text means Running, empty text
' means Stopped and clears isAuthenticated, and an exception means Error. A serial number that
' differs from the stored UID also clears isAuthenticated.
Imports WelroVo.Core.ServiceStatus
Public Class SmartCardManager
    Implements IServiceManager

    Public Event StatusChanged(Status As ServiceStatus) Implements IServiceManager.StatusChanged


    Public Property ServiceName As String Implements IServiceManager.ServiceName
    Public Property ServicePath As String Implements IServiceManager.ServicePath
    Public Property ServiceExecutable As String Implements IServiceManager.ServiceExecutable
    Public Property webCoreProcess As Process = Nothing
    Public Property taxCoreApiUrl As String = ""
    Public Property isAuthenticated As Boolean = False
    Private Property IsVirtual As Boolean = False
    Property cardInfo As SmartCardInfo = New SmartCardInfo()
    ''' <summary>
    ''' A new fixture is created on every call, and IsVirtual, which only the constructors set,
    ''' decides its type.
    ''' </summary>
    Private Function GetSdcFixture() As ISDCFixture
        Dim rtn As ISDCFixture
        If IsVirtual Then
            rtn = New VirtualSmartCard()
        Else
            rtn = New ESDCFixture()
        End If

        Return rtn
    End Function
    ''' <summary>
    ''' With this constructor, ServiceName, ServicePath and ServiceExecutable stay Nothing.
    ''' </summary>
    Public Sub New(IsVirtualSmartCard As Boolean)
        CardStatus = False
        If IsVirtualSmartCard Then
            IsVirtual = True
        End If

    End Sub

    Public Sub New(ServicePath As String, ServiceExecutable As String, ServiceName As String, Optional IsVirtualSmartCard As Boolean = False)

        CardStatus = False
        If IsVirtualSmartCard Then
            IsVirtual = True
        End If
        Me.ServiceExecutable = ServiceExecutable
        Me.ServicePath = ServicePath
        Me.ServiceName = ServiceName

    End Sub


    Friend Function SendCommand(cmd As CommonAPIGlobals.SDCInternalCommands) As Boolean Implements IServiceManager.SendCommand
        Dim rtn As Boolean

        Return rtn
    End Function

    Public Function IsServiceRunning() As Boolean Implements IServiceManager.IsServiceRunning

        Dim rtn As Boolean

        Return rtn
    End Function

    Public Sub [Stop]() Implements IServiceManager.Stop
        Throw New NotImplementedException()
    End Sub

    Public Sub Pause() Implements IServiceManager.Pause
        Throw New NotImplementedException()

    End Sub

    Public Sub Start() Implements IServiceManager.Start
        Throw New NotImplementedException()

    End Sub

    Public Function Toggle() As Boolean Implements IServiceManager.Toggle
        Dim rtn As Boolean


        Return rtn
    End Function

    Public Property CardStatus As Boolean

    Public Property Status As ServiceStatus Implements IServiceManager.Status
    ''' <summary>
    ''' The event is raised on every call, even when the status is unchanged from the previous
    ''' check.
    ''' </summary>
    Sub CheckSmartCard()

        Try

            ' An empty summary comes either from a missing certificate or from one whose subject
            ' and extensions match none of the keys, and both are reported as Stopped.
            If Not String.IsNullOrEmpty(GetInfo()) Then

                CardStatus = True
                Status = ServiceStatus.Running
                RaiseEvent StatusChanged(ServiceStatus.Running)
            Else
                CardStatus = False
                isAuthenticated = False
                Status = ServiceStatus.Stopped
                RaiseEvent StatusChanged(ServiceStatus.Stopped)

            End If
        Catch ex As Exception
            CardStatus = False
            Status = ServiceStatus.Error
            RaiseEvent StatusChanged(ServiceStatus.Error)

        End Try
    End Sub


    Public Function GetInfo() As String
        Dim rtn As String
        Dim sdcFixture As ISDCFixture = GetSdcFixture()
        ' The PIN comes from the configuration singleton, and the returned bytes must be a form
        ' X509Certificate2 can parse.
        Dim sdcInfo = sdcFixture.ExportCertificate(Core.AppConfiguration.GetInstance().PIN)
        If sdcInfo IsNot Nothing Then
            Dim rtnStr As New Text.StringBuilder
            Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = New System.Security.Cryptography.X509Certificates.X509Certificate2(sdcInfo)
            ' Indexing the third extension throws when the certificate has fewer than three, which
            ' CheckSmartCard then reports as Error.
            Dim extension = cert.Extensions(2)

            ' Each comma-separated part is matched by its trimmed prefix, and the value is the
            ' piece after the first "=". For example, " L=Springfield" gives "Springfield".
            ' Because each prefix includes "=", "OU=" is not caught by the "O=" test.
            For Each itm As String In cert.Subject.Split(","c)
                If itm.Trim().StartsWith("STREET") Then
                    rtnStr.Append("Street: " & itm.Split("="c)(1) & vbNewLine)
                    cardInfo.Address = itm.Split("="c)(1)
                ElseIf itm.Trim().StartsWith("L=") Then
                    rtnStr.Append("City: " & itm.Split("="c)(1) & vbNewLine)
                    cardInfo.City = itm.Split("="c)(1)
                ElseIf itm.Trim().StartsWith("S=") Then
                    rtnStr.Append("District: " & itm.Split("="c)(1) & vbNewLine)
                    cardInfo.District = itm.Split("="c)(1)
                ElseIf itm.Trim().StartsWith("OU=") Then
                    rtnStr.Append("Location: " & itm.Split("="c)(1) & vbNewLine)
                    cardInfo.Location = itm.Split("="c)(1)
                ElseIf itm.Trim().StartsWith("O=") Then
                    rtnStr.Append("Name: " & itm.Split("="c)(1) & vbNewLine)
                    cardInfo.Name = itm.Split("="c)(1)
                ElseIf itm.Trim().StartsWith("CN=") Then
                    rtnStr.Append("Certificate: " & itm.Split("="c)(1) & vbNewLine)
                    ' The common name is copied to the configuration, to TaxAuthorityCommander.cn
                    ' and to cardInfo.
                    AppConfiguration.GetInstance().CertificateName = itm.Split("="c)(1)
                    TaxAuthorityCommander.cn = itm.Split("="c)(1)
                    cardInfo.Certificate = itm.Split("="c)(1)
                ElseIf itm.Trim().StartsWith("SERIALNUMBER=") Then
                    rtnStr.Append("SerialNumber: " & itm.Split("="c)(1) & vbNewLine)
                    ' A differing serial number clears isAuthenticated before the new UID is
                    ' stored, while a matching one leaves the flag as it was.
                    If AppConfiguration.GetInstance().UID <> itm.Split("="c)(1) Then
                        'this means new user authentication is required
                        isAuthenticated = False
                    End If


                    AppConfiguration.GetInstance().UID = itm.Split("="c)(1)
                    cardInfo.UID = itm.Split("="c)(1)
                End If
            Next

            Dim oidEnumerator = cert.Extensions.GetEnumerator()
            While oidEnumerator.MoveNext()
                Dim x2 = oidEnumerator.Current
                ' In Like, "*" matches any run of characters, so any OID under this arc with at
                ' least three more dot-separated parts matches.
                If x2.Oid.Value Like "1.3.6.1.4.1.49952.*.*.*" Then
                    Debug.WriteLine(x2.Oid.FriendlyName)
                    Debug.WriteLine(x2.Oid.Value)
                    Dim x1 = x2.RawData
                    If x1 IsNot Nothing Then
                        ' RawData holds the encoded extension value, so the decoded text may carry
                        ' leading encoding bytes, and the Contains test below tolerates them.
                        Dim API_URL = System.Text.Encoding.UTF8.GetString(x1)
                        ' Text mentioning "http" becomes the API URL and any other matching
                        ' extension becomes the TIN, with later matches overwriting earlier ones.
                        If API_URL.Contains("http") Or API_URL.Contains("https") Then
                            taxCoreApiUrl = API_URL
                            cardInfo.ApiUrl = API_URL
                        Else
                            rtnStr.Append("TIN:" & API_URL & vbNewLine)
                            cardInfo.Tin = API_URL

                        End If
                    End If
                End If
            End While
            rtn = rtnStr.ToString()
        Else
            rtn = ""
        End If
        Return rtn
    End Function


    Public Class SmartCardInfo
        Public Property Name As String
        Public Property Address As String
        Public Property Location As String
        Public Property City As String
        Public Property Tin As String
        Public Property District As String
        Public Property Country As String
        Public Property ApiUrl As String
        Public Property UID As String
        Public Property Certificate As String
    End Class

    ''' <summary>
    ''' This reports True whether or not a card is present.
    ''' </summary>
    Public Function IsAvailable() As Boolean Implements IServiceManager.IsAvailable
        Return True

    End Function

    Public Sub [Resume]() Implements IServiceManager.Resume
        Throw New NotImplementedException()


    End Sub

    Public Function Execute(methodName As String, ParamArray params() As Object) As Object Implements IServiceManager.Execute
        Throw New NotImplementedException()
    End Function

End Class
