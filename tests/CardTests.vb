' Runs the smart-card fixtures, the card manager and the virtual card against the card stub, which
' answers over the reader socket with its PIN, certificate and TaxCore key. The tests share static
' state: the settings singleton, ESDCFixture's PIN flag and its reader resolver. The constructor
' and Dispose reset that state around each test. Tests that take the card out put it back in a
' Finally block, so the tests after them still find it in its usual reader.
Imports System.IO
Imports PCSC
Imports PCSC.Iso7816
Imports WelroVo.Core
Imports Xunit
Imports DataReaderFixture = WelroVo.DataReader.ESDCFixture

<Collection("card")>
Public Class CardTests
    Implements IDisposable

    Private ReadOnly card As Card
    ''' <summary>
    ''' Typed Object so that settings are read and written late-bound, by name.
    ''' </summary>
    Private ReadOnly settings As Object = AppConfiguration.GetInstance()

    Public Sub New(card As Card)
        Me.card = card
        settings.PIN = Card.PIN
        settings.SmartCardClass = ""
        settings.UID = ""
        ' A refused PIN sets this shared flag. After that, IsAvailable fails even with the right
        ' PIN, so each test starts with the flag cleared.
        ESDCFixture.IsPINVerificationRequired = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ESDCFixture.IsPINVerificationRequired = False
        ' Clearing the resolver keeps a custom reader set by one test from serving the next.
        ESDCFixture.CustomIsoReaderResolver = Nothing
        settings.PIN = Card.PIN
        settings.SmartCardClass = ""
    End Sub

    <Fact>
    Public Sub ReadsTheCardWithItsPIN()
        Dim fixture As New ESDCFixture
        ' The stub hands out the TaxCore key only after a VERIFY with Card.PIN succeeds, while it
        ' returns the certificate without one.
        Assert.True(fixture.IsAvailable(Card.PIN))
        Assert.True(fixture.IsPINCorrect(Card.PIN))
        Assert.Equal(Card.Certificate, fixture.ExportCertificate(Card.PIN))
        Assert.Equal(Card.TaxCoreKey, fixture.ExportTaxCorePublicKey(Card.PIN))
    End Sub

    <Fact>
    Public Sub APINTheCardRefusesGivesNoKeyAndStopsIsAvailable()
        Dim fixture As New ESDCFixture
        settings.PIN = "4321"
        ' The stub answers a wrong PIN with 63C0 and a key request before verification with 6982;
        ' the fixture reports these as False and Nothing.
        Assert.False(fixture.IsPINCorrect("4321"))
        Assert.Null(fixture.ExportTaxCorePublicKey("4321"))
        Assert.False(fixture.IsAvailable("4321"))
        ' The flag stays set after a refused PIN, so IsAvailable keeps failing even with the right
        ' PIN until something clears the flag.
        Assert.True(ESDCFixture.IsPINVerificationRequired)
        settings.PIN = Card.PIN
        Assert.False(fixture.IsAvailable(Card.PIN))
    End Sub

    <Fact>
    Public Sub EachCallReleasesTheCardAndItsContext()
        Dim fixture As New ESDCFixture
        Dim reader As New DataReaderFixture
        ' One export runs before the baseline is taken, so only handles left by the repeated calls
        ' are counted.
        fixture.ExportCertificate(Card.PIN)
        Dim before = OpenHandles()
        For i = 1 To 2
            fixture.IsAvailable(Card.PIN)
            fixture.IsPINCorrect(Card.PIN)
            fixture.ExportCertificate(Card.PIN)
            fixture.ExportTaxCorePublicKey(Card.PIN)
            reader.IsAvailable(1234)
            reader.ExportCertificate()
            reader.ExportTaxCorePublicKey(1234)
        Next
        ' Up to three extra handles are tolerated, and any drop down to 100 fewer passes.
        Assert.InRange(OpenHandles() - before, -100, 3)
    End Sub

    <Fact>
    Public Sub TheCardIsFoundBehindAnEmptyReader()
        ' The card leaves its usual reader and is put in on port 35964 instead of the stub's
        ' default 35963, so both fixtures must look past the reader left empty.
        card.Remove()
        Try
            card.Insert("35964")
            Assert.Equal(Card.Certificate, New ESDCFixture().ExportCertificate(Card.PIN))
            Assert.Equal(Card.Certificate, New DataReaderFixture().ExportCertificate())
        Finally
            card.Remove()
            ' Insert with no port puts the card back where the following tests expect it.
            card.Insert()
        End Try
    End Sub

    <Theory>
    <InlineData("123")>
    <InlineData("1235")>
    <InlineData("12x4")>
    Public Sub GetIntArrayTakesFourDigitsMatchingTheSetting(pin As String)
        Dim fixture As New ESDCFixture
        Assert.Equal(New Byte() {1, 2, 3, 4}, fixture.GetIntArray(Card.PIN))
        Assert.ThrowsAny(Of Exception)(Function() fixture.GetIntArray(pin))
    End Sub

    <Fact>
    Public Sub ACustomReaderServesWhenSmartCardClassIsSet()
        Dim resolved = 0
        ESDCFixture.CustomIsoReaderResolver = Function(context)
                                                  resolved += 1
                                                  Return New IsoReader(context, False)
                                              End Function
        Assert.Equal(Card.Certificate, New ESDCFixture().ExportCertificate(Card.PIN))
        ' While SmartCardClass is empty the resolver is not asked; set to Custom, the next export
        ' asks it exactly once.
        Assert.Equal(0, resolved)
        settings.SmartCardClass = "Custom"
        Assert.Equal(Card.Certificate, New ESDCFixture().ExportCertificate(Card.PIN))
        Assert.Equal(1, resolved)
    End Sub

    <Fact>
    Public Sub GetInfoReadsTheCertificate()
        Dim manager As New SmartCardManager(False) With {.isAuthenticated = True}
        Dim statuses As New List(Of ServiceStatus)
        AddHandler manager.StatusChanged, Sub(s) statuses.Add(s)
        manager.CheckSmartCard()
        ' The joined statuses read only Running, so CheckSmartCard raised a single StatusChanged
        ' event.
        Assert.Equal("Running", String.Join(",", statuses))
        Assert.Equal(ServiceStatus.Running, manager.Status)
        ' The card's serial differs from the UID set before: a new user must authenticate.
        Assert.False(manager.isAuthenticated)
        Dim info = manager.GetInfo()
        ' Each line is matched with its trailing newline, so extra text after a value on the same
        ' line would fail.
        For Each line In {"Street: Glavna 1", "City: Novi Grad", "District: Centar", "Location: Main Shop", "Name: Test Trgovina", "Certificate: WLRV7Q2X", "SerialNumber: WLRV7Q2X", "TIN:100200300"}
            Assert.Contains(line & vbNewLine, info)
        Next
        ' By now the card's serial is stored in the UID and CertificateName settings and in
        ' TaxAuthorityCommander's shared name.
        Assert.Equal("WLRV7Q2X", settings.UID)
        Assert.Equal("WLRV7Q2X", settings.CertificateName)
        Assert.Equal("WLRV7Q2X", TaxAuthorityCommander.cn)
        Assert.Equal("https://api.taxcore.test/", manager.taxCoreApiUrl)
        Assert.Equal("https://api.taxcore.test/", manager.cardInfo.ApiUrl)
        Assert.Equal("100200300", manager.cardInfo.Tin)
        Assert.Equal("Novi Grad", manager.cardInfo.City)
    End Sub

    <Fact>
    Public Sub WithoutTheCardNothingAnswers()
        card.Remove()
        Try
            ' Handles are counted with the card out, and at most two new ones may remain after all
            ' the failed calls.
            Dim before = OpenHandles()
            Dim manager As New SmartCardManager(False) With {.isAuthenticated = True}
            manager.CheckSmartCard()
            Assert.Equal(ServiceStatus.Stopped, manager.Status)
            Assert.False(manager.isAuthenticated)
            Assert.False(New ESDCFixture().IsPINCorrect(Card.PIN))
            Dim reader As New DataReaderFixture
            ' Without a card the data reader fails in three ways: IsAvailable gives False,
            ' ExportCertificate gives Nothing, but ExportTaxCorePublicKey throws.
            Assert.False(reader.IsAvailable(1234))
            Assert.Null(reader.ExportCertificate())
            Assert.ThrowsAny(Of Exception)(Function() reader.ExportTaxCorePublicKey(1234))
            Assert.InRange(OpenHandles() - before, -100, 2)
        Finally
            card.Insert()
        End Try
    End Sub

    <Fact>
    Public Sub TheVirtualCardIsMadeOfSettings()
        ' The virtual card takes its PIN, certificate and key from these settings rather than the
        ' stub, so Card.PIN gets no key from it.
        settings.APDU_PIN = "5678"
        settings.APDU_CertificatePath = Path.Combine(Card.Folder, "certificate.der")
        settings.APDU_PublicKeyPath = Path.Combine(Card.Folder, "taxcore.key")
        Dim virtualCard As New VirtualSmartCard
        Assert.True(virtualCard.IsAvailable("5678"))
        Assert.Null(virtualCard.ExportTaxCorePublicKey(Card.PIN))
        Assert.Equal(Card.TaxCoreKey, virtualCard.ExportTaxCorePublicKey("5678"))
        Dim manager As New SmartCardManager("", "", "card", True)
        manager.CheckSmartCard()
        Assert.Equal(ServiceStatus.Running, manager.Status)
        Assert.Equal("Test Trgovina", manager.cardInfo.Name)
        ' A file that is no certificate.
        settings.APDU_CertificatePath = settings.APDU_PublicKeyPath
        manager.CheckSmartCard()
        ' A bad certificate file ends in Error, unlike the Stopped of a missing card.
        Assert.Equal(ServiceStatus.Error, manager.Status)
    End Sub

    <Fact>
    Public Sub TheDataReaderReadsTheCardWithAnIntegerPIN()
        Dim reader As New DataReaderFixture
        Assert.True(reader.IsAvailable(1234))
        Assert.Equal(Card.Certificate, reader.ExportCertificate())
        Assert.Equal(Card.TaxCoreKey, reader.ExportTaxCorePublicKey(1234))
        ' This reader takes the PIN as an integer, and 4321 is refused just as the string form is
        ' by the other fixture.
        Assert.False(reader.IsAvailable(4321))
        Assert.Null(reader.ExportTaxCorePublicKey(4321))
        ' The PIN 0123 arrives as 123.
        Assert.Equal(New Byte() {0, 1, 2, 3}, reader.GetIntArray(123))
    End Sub
End Class
