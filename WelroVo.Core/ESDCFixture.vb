' Talks to a smart card over PC/SC using ISO 7816 APDUs. GetReader connects to the first reader
' whose card accepts the application select, and each public operation then builds a command with
' one of the builder functions, transmits it and judges the reply with ValidateAPDUResponse. Every
' operation opens its own reader inside a Using block, so each call is a separate connection.
' PIN-protected operations send PINVerify first and go on only if it succeeds. Shared properties
' can supply another reader when a smart card class is configured.
Imports System.Data
Imports System.IO
Imports System.Linq
Imports System.Text
Imports CommonAPI
Imports PCSC
Imports PCSC.Iso7816

Public Class ESDCFixture
    Implements ISDCFixture

    ''' <summary>
    ''' Shared by all instances. IsAvailable sets it to True on any failure, and after that every
    ''' IsAvailable call returns False without contacting the card; nothing in this class sets it
    ''' back.
    ''' </summary>
    Public Shared Property IsPINVerificationRequired As Boolean = False

    ''' <summary>
    ''' Milliseconds since the Unix epoch: the elapsed seconds are rounded to four decimals,
    ''' multiplied by 1000 and converted, so 1.23456 s becomes 1.2346, then 1234.6, then 1235.
    ''' </summary>
    Function UnixTimeNow() As ULong
        Return Convert.ToUInt64((Math.Round((DateTime.UtcNow - (New DateTime(1970, 1, 1, 0, 0, 0))).TotalSeconds, 4)) * 1000) ' s.ms --> ms
    End Function


    ''' <summary>
    ''' Failures here include no card found, a rejected PIN and a PIN that GetIntArray refuses
    ''' before anything is sent, and each of them returns False.
    ''' </summary>
    Public Function IsAvailable(PIN As String) As Boolean Implements ISDCFixture.IsAvailable
        If IsPINVerificationRequired Then
            Return False
        End If
        Try
            Dim iSSecureElement As Boolean = False
            Using isoReader = GetReader(iSSecureElement)
                Dim verifyPINResponse = isoReader.Transmit(PINVerify(isoReader, PIN))

                If Not ValidateAPDUResponse(verifyPINResponse.SW1, verifyPINResponse.SW2, verifyPINResponse.StatusWord) Then
                    Throw New Exception("Invalid PIN entered")
                End If
            End Using


        Catch ex As Exception
            IsPINVerificationRequired = True
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The key export is sent on the same connection only after the PIN check passes, and either
    ''' step failing returns Nothing; exceptions from GetReader or PINVerify are not caught and
    ''' reach the caller.
    ''' </summary>
    Public Function ExportTaxCorePublicKey(PIN As String) As Byte() Implements ISDCFixture.ExportTaxCorePublicKey
        Dim iSSecureElement As Boolean = False
        Using isoReader = GetReader(iSSecureElement)
            Dim verifyPINResponse = isoReader.Transmit(PINVerify(isoReader, PIN))
            If Not ValidateAPDUResponse(verifyPINResponse.SW1, verifyPINResponse.SW2, verifyPINResponse.StatusWord) Then

                Return Nothing
            End If

            'Get Public Key
            verifyPINResponse = isoReader.Transmit(ExportTaxCorePublicKey(isoReader, AppConfiguration.GetInstance().PIN))
            If Not ValidateAPDUResponse(verifyPINResponse.SW1, verifyPINResponse.SW2, verifyPINResponse.StatusWord) Then

                Return Nothing
            End If

            Dim keyArray = verifyPINResponse.GetData()


            Return keyArray
        End Using
    End Function


    ''' <summary>
    ''' No PIN check is sent, and unlike ExportTaxCorePublicKey every exception, including no card
    ''' found, is turned into Nothing.
    ''' </summary>
    Public Function ExportCertificate(PIN As String) As Byte() Implements ISDCFixture.ExportCertificate
        Try
            Dim iSSecureElement As Boolean = False
            Using isoReader = GetReader(iSSecureElement)
                Dim exportCertResponse = isoReader.Transmit(ExportCertificate(isoReader, Encoding.UTF8.GetBytes(CStr(0))))

                If Not ValidateAPDUResponse(exportCertResponse.SW1, exportCertResponse.SW2, exportCertResponse.StatusWord) Then

                    Return Nothing
                End If
                Dim certArray = exportCertResponse.GetData()

                Return certArray
            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Success depends on SW1 alone, since 144 is &amp;H90; SW2 and StatusWord are ignored, so 90
    ''' 01 passes and 6A 82 fails.
    ''' </summary>
    Public Function ValidateAPDUResponse(SW1 As Integer, SW2 As Integer, StatusWord As Integer) As Boolean
        If Not SW1 = 144 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The division is done in Double and CLng rounds half to even, so with the default 100 (a
    ''' DateTime tick is 100 ns) 250 ns gives 2.5 and then 2 ticks, while 350 ns gives 4 ticks.
    ''' </summary>
    Private Shared Function GetDTCTime(nanoseconds As ULong, ticksPerNanosecond As ULong) As DateTime
        Dim baseDTC = New DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim nsTicks = CLng(nanoseconds / ticksPerNanosecond)
        Return baseDTC.AddTicks(nsTicks)
    End Function

    Private Shared Function GetDTCTime(nanoseconds As ULong) As DateTime
        Return GetDTCTime(nanoseconds, 100UL)
    End Function

    ''' <summary>
    ''' These settings are shared and are read by CreateReaderInstance only when SmartCardClass is
    ''' non-empty; in that case the resolver takes precedence over the fixed reader.
    ''' </summary>
    Public Shared Property customIsoReader As IIsoReader = Nothing
    Public Delegate Function GetCustomIsoReader(hContext As SCardContext) As IIsoReader
    Public Shared Property CustomIsoReaderResolver As GetCustomIsoReader = Nothing

    ''' <summary>
    ''' In the custom branch without a resolver, the same shared reader object is returned on every
    ''' call, and it is Nothing unless customIsoReader was set.
    ''' </summary>
    Public Function CreateReaderInstance(hContext As SCardContext) As IIsoReader
        If Not String.IsNullOrEmpty(AppConfiguration.GetInstance().SmartCardClass) Then
            If CustomIsoReaderResolver IsNot Nothing Then
                Return CustomIsoReaderResolver.Invoke(hContext)
            Else
                ' The shared reader has a context of its own, so this one is released.
                hContext.Dispose()
                Return customIsoReader
            End If
        Else
            ' True releases the context when the reader is disposed.
            Return New IsoReader(hContext, True)
        End If
    End Function

    ''' <summary>
    ''' The returned reader is connected to the first card that answers the select with SW1
    ''' &amp;H90, and iSSecureElement is set to True. Callers dispose it, and with the default
    ''' IsoReader that also releases the context.
    ''' </summary>
    Private Function GetReader(ByRef iSSecureElement As Boolean) As IIsoReader Implements ISDCReader.GetReader

        Dim context = New SCardContext()
        context.Establish(SCardScope.User)
        Dim readerNames = context.GetReaders()
        Dim isoReader = CreateReaderInstance(context)
        ' Any failure while selecting, or no reader answering, is rethrown as a card-removed
        ' error after the context is released, and the original exception is not kept.
        Try
            ' The same reader is reconnected to each name in turn, passing over a reader that
            ' holds no card.
            For Each readerName As String In readerNames
                Try
                    isoReader.Connect(readerName, SCardShareMode.Shared, SCardProtocol.Any)
                Catch ex As Exception
                    Continue For
                End Try

                ' A failed Connect only skips that reader, but an exception from Transmit is not
                ' caught inside the loop, so it ends the whole search through the outer handler.
                Dim selectAppBytes = GetSelectAppBytes(isoReader)

                ' Send CommandApdu to the card
                Dim response = isoReader.Transmit(selectAppBytes)

                If response.SW1 = &H90 Then
                    ' Success
                    iSSecureElement = True
                    Exit For
                End If
            Next
            If Not iSSecureElement Then Throw New Exception("Card has been removed")
        Catch ex As Exception
            context.Dispose()
            Debug.WriteLine("Card has been removed")
            Throw New Exception("Card has been removed")
        End Try

        Return isoReader
    End Function

    ''' <summary>
    ''' Case 4 means data is sent and a reply is expected, and P1 &amp;H4 selects by the application
    ''' identifier held in Data. ActiveProtocol comes from the current connection, so this must be
    ''' built after Connect.
    ''' </summary>
    Private Function GetSelectAppBytes(isoReader As IIsoReader) As CommandApdu
        Dim selectAppBytes = New CommandApdu(IsoCase.Case4Short, isoReader.ActiveProtocol)
        selectAppBytes.CLA = &H0
        selectAppBytes.Instruction = InstructionCode.SelectFile ' Select File
        selectAppBytes.P1 = &H4
        selectAppBytes.P2 = &H0
        selectAppBytes.Data = New Byte() {&HA0, &H0, &H0, &H7, &H48, &H46, &H4A, &H49,
            &H2D, &H54, &H61, &H78, &H43, &H6F, &H72, &H65}
        Return selectAppBytes
    End Function

    ''' <summary>
    ''' Case 3 short sends the PIN bytes and expects no response data. GetIntArray can throw before
    ''' the command exists, and callers treat that like a rejected PIN.
    ''' </summary>
    Function PINVerify(reader As IIsoReader, PIN As String) As CommandApdu
        Dim cmd = New CommandApdu(IsoCase.Case3Short, reader.ActiveProtocol) With {
            .CLA = &H88,
            .INS = 17,
            .P1 = &H4,
            .P2 = &H0,
            .Data = GetIntArray(PIN)
        }

        Return cmd
    End Function

    ''' <summary>
    ''' The builders share CLA &amp;H88, P1 &amp;H4 and P2 &amp;H0 and differ in INS and IsoCase.
    ''' The decimal INS values 17, 18 and 33 are &amp;H11, &amp;H12 and &amp;H21.
    ''' </summary>
    Function ExportInternaldata(reader As IIsoReader, PIN As String) As CommandApdu
        Dim cmd = New CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol) With {
            .CLA = &H88,
            .INS = 18,
            .P1 = &H4,
            .P2 = &H0,
            .Data = New Byte(-1) {}
        }

        Return cmd
    End Function

    Function StartAudit(reader As IIsoReader, PIN As String) As CommandApdu
        Dim cmd = New CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol) With {
            .CLA = &H88,
            .INS = 33,
            .P1 = &H4,
            .P2 = &H0,
            .Data = New Byte(-1) {}
        }

        Return cmd
    End Function
    Function EndAudit(reader As IIsoReader, payload As Integer) As CommandApdu
        Dim cmd = New CommandApdu(IsoCase.Case3Extended, reader.ActiveProtocol) With {
            .CLA = &H88,
            .INS = &H20,
            .P1 = &H4,
            .P2 = &H0,
            .Data = New Byte(-1) {}
        }

        Return cmd
    End Function
    Function ExportTaxCorePublicKey(reader As IIsoReader, PIN As String) As CommandApdu
        Dim cmd = New CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol) With {
            .CLA = &H88,
            .INS = &H7,
            .P1 = &H4,
            .P2 = &H0,
            .Data = New Byte(-1) {}
        }

        Return cmd
    End Function


    ''' <summary>
    ''' Case 4 extended sends the caller's data unchanged and expects a reply; extended length lets
    ''' either one exceed 255 bytes.
    ''' </summary>
    Function SignInvoiceCommand(reader As IIsoReader, data() As Byte) As CommandApdu
        Dim cmd = New CommandApdu(IsoCase.Case4Extended, reader.ActiveProtocol) With {
            .CLA = &H88,
            .INS = &H13,
            .P1 = &H4,
            .P2 = &H0,
            .Data = data
        }

        Return cmd
    End Function

    Function ExportCertificate(reader As IIsoReader, data() As Byte) As CommandApdu
        Dim cmd = New CommandApdu(IsoCase.Case4Extended, reader.ActiveProtocol) With {
            .CLA = &H88,
            .INS = &H4,
            .P1 = &H4,
            .P2 = &H0,
            .Data = New Byte(-1) {}
        }

        Return cmd
    End Function

    Function GetApiVersion(reader As IIsoReader, data() As Byte) As CommandApdu
        Dim cmd = New CommandApdu(IsoCase.Case4Extended, reader.ActiveProtocol) With {
            .CLA = &H88,
            .INS = &H9,
            .P1 = &H4,
            .P2 = &H0
        }

        Return cmd
    End Function

    ''' <summary>
    ''' On a little-endian machine BitConverter puts the low byte first, so reversing it gives
    ''' big-endian order: 1 becomes 00 00 00 00 00 00 00 01.
    ''' </summary>
    Private Function ConvertUInt64To8ByteBigEndianArray(counter As ULong) As Byte()
        Return BitConverter.GetBytes(counter).Reverse().ToArray()
    End Function

    ''' <summary>
    ''' The amount is scaled by 10000, and the most significant of its 8 big-endian bytes is
    ''' dropped. So 12.5 becomes 125000 = &amp;H1E848, which gives 00 00 00 00 01 E8 48. Values of
    ''' 2^56 or more lose their top byte, and a negative amount makes the conversion to ULong throw.
    ''' </summary>
    Private Function ConvertAmountToUInt64_7ByteBigEndianArray(amount As Decimal) As Byte()
        Dim bytes As IEnumerable(Of Byte) = BitConverter.GetBytes(CType((HalfRoundUp4(amount) * 10000D), ULong)).Reverse()
        bytes = bytes.Skip(1).Take(7)
        Return bytes.ToArray()
    End Function

    ''' <summary>
    ''' Midpoints round away from zero, so 1.23455 becomes 1.2346 and -1.23455 becomes -1.2346,
    ''' unlike banker's rounding.
    ''' </summary>
    Private Function HalfRoundUp4(value As Decimal) As Decimal
        Return Math.Round(value, 4, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Each character becomes one byte parsed as a hex digit, so "1234" gives {1, 2, 3, 4}, and a
    ''' non-hex character makes Convert throw.
    ''' </summary>
    Public Function GetIntArray(num As String) As Byte()
        Dim listOfInts As List(Of Byte) = New List(Of Byte)()
        Dim digits = num.ToString()

        For Each d As Char In digits
            listOfInts.Add(Convert.ToInt32(("0x" + d), 16))
        Next


        If Not listOfInts.Count = 4 Then
            Throw New Exception("Fatal error! 4 bytes expected, got " + CStr(listOfInts.Count))
        End If
        ' The bytes are joined back as decimal text and must equal the configured PIN; a letter
        ' such as A joins as 10.
        If Not String.Join("", listOfInts) = AppConfiguration.GetInstance().PIN Then
            Throw New Exception("Fatal error! 4 bytes expected, got " + CStr(listOfInts.Count))
        End If

        Return listOfInts.ToArray()
    End Function

    ''' <summary>
    ''' Whether the card accepts the PIN, verified as IsAvailable does; any failure is False.
    ''' </summary>
    Function IsPINCorrect(PIN As String) As Boolean Implements ISDCFixture.IsPINCorrect
        ' Unlike IsAvailable, a failure here leaves IsPINVerificationRequired unchanged.
        Try
            Dim iSSecureElement As Boolean = False
            Using isoReader = GetReader(iSSecureElement)
                Dim verifyPINResponse = isoReader.Transmit(PINVerify(isoReader, PIN))
                Return ValidateAPDUResponse(verifyPINResponse.SW1, verifyPINResponse.SW2, verifyPINResponse.StatusWord)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
