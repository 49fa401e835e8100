' Reads the card's certificate, then asks the update server for a licence:
'   mono DataReaderExample.exe PIN UPDATER-ADDRESS
Imports System.Security.Cryptography.X509Certificates
Imports WelroVo.DataReader

''' <summary>
''' The PIN argument goes through CInt, so a non-numeric PIN throws before IsAvailable runs. The
''' certificate is exported whatever IsAvailable answers, and its simple name becomes the request's
''' uid, next to the machine name and OS version.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim reader As New ESDCFixture
        Console.WriteLine("Card accepts the PIN: " & reader.IsAvailable(CInt(args(0))))
        Dim certificate As New X509Certificate2(reader.ExportCertificate())
        Console.WriteLine("Certificate: " & certificate.Subject)
        HttpClientEx.UpdaterAddress = args(1)
        Dim request As New HttpClientEx.ExtendedLicenceRequestModel With {
            .uid = certificate.GetNameInfo(X509NameType.SimpleName, False),
            .computerName = Environment.MachineName,
            .operatingSystem = Environment.OSVersion.ToString()
        }
        Console.WriteLine("Update server: " & New HttpClientEx().GetUpdate(request))
    End Sub
End Module
