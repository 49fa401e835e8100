''' <summary>
''' A card with no reader behind it, made of settings: its PIN is APDU_PIN, its certificate the
''' file at APDU_CertificatePath and its TaxCore public key the file at APDU_PublicKeyPath.
''' </summary>
Public Class VirtualSmartCard
    Implements ISDCFixture

    Public Function IsAvailable(PIN As String) As Boolean Implements ISDCFixture.IsAvailable
        Return IsPINCorrect(PIN)
    End Function

    Public Function IsPINCorrect(PIN As String) As Boolean Implements ISDCFixture.IsPINCorrect
        Return PIN = AppConfiguration.GetInstance().APDU_PIN
    End Function

    ''' <summary>
    ''' Like the card, it gives the certificate without a PIN; Nothing when there is no file.
    ''' </summary>
    Public Function ExportCertificate(PIN As String) As Byte() Implements ISDCFixture.ExportCertificate
        Return ReadFile(AppConfiguration.GetInstance().APDU_CertificatePath)
    End Function

    Public Function ExportTaxCorePublicKey(PIN As String) As Byte() Implements ISDCFixture.ExportTaxCorePublicKey
        If Not IsPINCorrect(PIN) Then Return Nothing
        Return ReadFile(AppConfiguration.GetInstance().APDU_PublicKeyPath)
    End Function

    Private Function ReadFile(path As String) As Byte()
        If Not IO.File.Exists(path) Then Return Nothing
        Return IO.File.ReadAllBytes(path)
    End Function

    Public Function GetReader(ByRef iSSecureElement As Boolean) As PCSC.Iso7816.IIsoReader Implements ISDCReader.GetReader
        iSSecureElement = False
        Return Nothing
    End Function
End Class
