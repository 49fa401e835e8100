' Talks to a smart-card secure element over PC/SC. Each public operation opens a reader through
' GetReader, which selects the card application, then sends one or more command APDUs from the
' builder methods and checks each reply with ValidateAPDUResponse. Every builder uses CLA 0x88, P1
' 0x04 and P2 0x00, and they differ only in instruction code and ISO case. Where a PIN is needed,
' the PIN verify command must go out on the same open connection before the protected command. The
' remaining helpers turn times, counters and amounts into numbers and big-endian byte arrays.
Imports System.Text
Imports PCSC
Imports PCSC.Iso7816
Public Class ESDCFixture

    ''' <summary>
    ''' Gives milliseconds since 1970-01-01. The seconds are rounded to four decimals and then
    ''' scaled, so 1.23456 s becomes 1.2346, then 1234.6, and Convert.ToUInt64 rounds that to 1235.
    ''' </summary>
    Public Function UnixTimeNow() As ULong
        Return Convert.ToUInt64(Math.Round((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds, 4) * 1000)
    End Function
    ''' <summary>
    ''' Any exception, such as the card-removed error thrown by GetReader, returns False instead of
    ''' reaching the caller.
    ''' </summary>
    Public Function IsAvailable(PIN As Integer) As Boolean

        Try
            Dim isSecureElementAvi As Boolean = False
            Using _isoReader As IsoReader = GetReader(isSecureElementAvi)

                Dim response As Response = _isoReader.Transmit(PINVerify(_isoReader, PIN))
                If Not ValidateAPDUResponse(response.SW1, response.SW2,
                       response.StatusWord) Then
                    Return False
                End If
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    Public Function ExportTaxCorePublicKey(PIN As Integer) As Byte()

        Dim isSecureElementAvi As Boolean = False
        ' There is no Try here, so the card-removed exception from GetReader reaches the caller,
        ' while a failed status word returns Nothing.
        Using _isoReader As IsoReader = GetReader(isSecureElementAvi)

            Dim response As Response = _isoReader.Transmit(PINVerify(_isoReader, PIN))
            If Not ValidateAPDUResponse(response.SW1, response.SW2,
                       response.StatusWord) Then
                Return Nothing
            End If

            ' The call has the same name as this method, but with two arguments it resolves to the
            ' builder overload that returns the APDU. It runs on the connection the PIN was just
            ' verified on.
            response = _isoReader.Transmit(
                    ExportTaxCorePublicKey(_isoReader, PIN))
            If Not ValidateAPDUResponse(response.SW1, response.SW2,
                       response.StatusWord) Then
                Return Nothing
            End If
            Dim taxCorePublicKey As Byte() = response.GetData
            Return taxCorePublicKey
        End Using
    End Function
    Public Function ExportCertificate() As Byte()
        Try
            Dim isSecureElementAvi As Boolean = False
            Using _isoReader As IsoReader = GetReader(isSecureElementAvi)

                ' The no-argument call resolves to this method, and the two-argument call resolves
                ' to the builder. No PIN is verified first, and any failure, including no card,
                ' returns Nothing.
                Dim response As Response = _isoReader.Transmit(ExportCertificate(_isoReader, Encoding.UTF8.GetBytes(CStr(0))))
                If Not ValidateAPDUResponse(response.SW1, response.SW2,
                       response.StatusWord) Then
                    Return Nothing
                End If
                Dim certdata As Byte() = response.GetData
                Return certdata
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The result depends on SW1 alone: 144 (0x90) passes and any other value fails.
    ''' </summary>
    Public Function ValidateAPDUResponse(ByVal SW1 As Integer, ByVal SW2 As Integer, ByVal StatusWord As Integer) As Boolean

        If SW1 <> 144 Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Counts from 2000-01-01 UTC. The nanoseconds are divided by the ratio to get 100 ns ticks, so
    ''' 1,000,000,000 ns with the default 100 gives 10,000,000 ticks, one second later. CLng rounds
    ''' a half result to even.
    ''' </summary>
    Private Shared Function GetDTCTime(nanoseconds As ULong, ticksPerNanosecond As ULong) As DateTime
        Dim startDate As New DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim ticks As Long = CLng(nanoseconds / ticksPerNanosecond)
        Return startDate.AddTicks(ticks)
    End Function
    Private Shared Function GetDTCTime(nanoseconds As ULong) As DateTime
        Return GetDTCTime(nanoseconds, 100UL)
    End Function

    ''' <summary>
    ''' Tries each reader in order, passing over one that holds no card, and stops at the first one
    ''' that answers the select with SW1 0x90. If none does, or a select fails, the context is
    ''' released and a card-removed error is thrown. The returned reader releases it when disposed.
    ''' </summary>
    Private Function GetReader(ByRef iSSecureElement As Boolean) As IsoReader
        Dim context = New SCardContext()
        context.Establish(SCardScope.User)

        Dim readerNames As String() = context.GetReaders()
        Dim isoReader As IsoReader = New IsoReader(context, True)
        Try
            For Each reader In readerNames
                Try
                    isoReader.Connect(reader, SCardShareMode.[Shared], SCardProtocol.Any)
                Catch ex As Exception
                    Continue For
                End Try
                Dim response As Response = isoReader.Transmit(GetSelectAppBytes(isoReader))
                If response.SW1 = 144 Then
                    ' This ByRef flag is set only here, and the check after the loop relies on it
                    ' to tell a found card from an exhausted list.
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
    Private Function GetSelectAppBytes(ByVal isoReader As IsoReader) As CommandApdu
        ' Case 4 sends the application identifier bytes below as the body and expects response
        ' data back. P1 0x04 selects by name.
        Dim select_app = New CommandApdu(IsoCase.Case4Short, isoReader.ActiveProtocol)
        select_app.CLA = &H00
        select_app.Instruction = InstructionCode.SelectFile
        select_app.P1 = &H04 'Select
        select_app.P2 = &H00
        select_app.Data = {160, 0, 0, 7, 72, 70, 74, 73, 45, 84, 97, 120, 67, 111, 114, 101}
        Return select_app
    End Function
    Public Function PINVerify(ByVal reader As Iso7816.IsoReader, ByVal PIN As Integer) As CommandApdu
        ' Case 3 sends data and expects no response data. The body is the four digit bytes from
        ' GetIntArray.
        Dim cmd As CommandApdu = New CommandApdu(IsoCase.Case3Short, reader.ActiveProtocol)

        cmd.CLA = &H88
        cmd.INS = &H11 'PIN Verify code
        cmd.P1 = &H4
        cmd.P2 = &H0

        Dim cardPin = GetIntArray(PIN)
        cmd.Data = cardPin
        Return cmd
    End Function

    'send ExportInternaldata
    Public Function ExportInternaldata(ByVal reader As Iso7816.IsoReader, ByVal PIN As Integer) As CommandApdu
        ' Case 2 with an empty body sends nothing and expects data back. Extended length lets the
        ' reply exceed 256 bytes.
        Dim cmd As CommandApdu = New CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol)

        cmd.CLA = &H88
        cmd.INS = &H12
        cmd.P1 = &H4
        cmd.P2 = &H0

        cmd.Data = New Byte(-1) {}
        Return cmd
    End Function
    Public Function StartAudit(ByVal reader As Iso7816.IsoReader, ByVal PIN As Integer) As CommandApdu
        Dim cmd As CommandApdu = New CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol)

        cmd.CLA = &H88
        cmd.INS = &H21
        cmd.P1 = &H4
        cmd.P2 = &H0

        cmd.Data = New Byte(-1) {}
        Return cmd
    End Function
    Public Function EndAudit(ByVal reader As Iso7816.IsoReader, ByVal payload As Integer) As CommandApdu
        ' Case 3 is built here with an empty body.
        Dim cmd As CommandApdu = New CommandApdu(IsoCase.Case3Extended, reader.ActiveProtocol)

        cmd.CLA = &H88
        cmd.INS = &H20
        cmd.P1 = &H4
        cmd.P2 = &H0

        cmd.Data = New Byte(-1) {}
        Return cmd
    End Function

    Public Function ExportTaxCorePublicKey(ByVal reader As Iso7816.IsoReader, ByVal PIN As Integer) As CommandApdu
        ' Case 2: sends no data and expects the key back.
        Dim cmd As CommandApdu = New CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol)

        cmd.CLA = &H88
        cmd.INS = &H7
        cmd.P1 = &H4
        cmd.P2 = &H0

        Dim cardPin = New Byte(-1) {}
        cmd.Data = cardPin
        Return cmd
    End Function
    Public Function SignInvoiceCommand(ByVal reader As Iso7816.IsoReader, ByVal data As Byte()) As CommandApdu
        ' The caller's bytes are sent unchanged as the body, and a response is expected. Extended
        ' length allows bodies of up to 65535 bytes.
        Dim cmd As CommandApdu = New CommandApdu(IsoCase.Case4Extended, reader.ActiveProtocol)

        cmd.CLA = &H88
        cmd.INS = &H13
        cmd.P1 = &H4
        cmd.P2 = &H0
        cmd.Data = data
        Return cmd
    End Function
    Public Function ExportCertificate(ByVal reader As Iso7816.IsoReader, ByVal data As Byte()) As CommandApdu
        Dim cmd As CommandApdu = New CommandApdu(IsoCase.Case4Extended, reader.ActiveProtocol)

        cmd.CLA = &H88
        cmd.INS = &H4 'Export Certificate
        cmd.P1 = &H4
        cmd.P2 = &H0
        cmd.Data = New Byte(-1) {}
        Return cmd
    End Function
    Public Function GetApiVersion(ByVal reader As Iso7816.IsoReader, ByVal data As Byte()) As CommandApdu
        Dim cmd As CommandApdu = New CommandApdu(IsoCase.Case4Extended, reader.ActiveProtocol)

        cmd.CLA = &H88
        cmd.INS = &H9
        cmd.P1 = &H4
        cmd.P2 = &H0
        Return cmd
    End Function

    Private Function ConvertUInt64To8ByteBigEndianArray(counter As ULong) As Byte()
        ' BitConverter gives bytes in machine order, which is little-endian on x86 and x64, so
        ' reversing yields big-endian: 1 becomes {0,0,0,0,0,0,0,1}.
        Return BitConverter.GetBytes(counter).Reverse().ToArray()
    End Function
    ''' <summary>
    ''' Works in units of 0.0001. For example, 12.34565 rounds to 12.3457, which is 123457
    ''' (0x01E241) as an integer, and that becomes {0,0,0,0,1,0xE2,0x41}. A negative amount makes
    ''' Convert.ToUInt64 throw OverflowException, and values of 2^56/10000 or more lose their top
    ''' byte.
    ''' </summary>
    Private Function ConvertAmountToUInt64_7ByteBigEndianArray(amount As Decimal) As Byte()


        Dim uib As IEnumerable(Of Byte) = BitConverter.GetBytes(Convert.ToUInt64(
                HalfRoundUp4(amount) * 10000)).Reverse()

        ' first byte should be zero. 
        ' Take last 7 (think: "drop the head")
        uib = uib.Skip(1).Take(7)

        Return uib.ToArray()
    End Function

    Private Function HalfRoundUp4(value As Decimal) As Decimal
        ' Midpoints move away from zero, so 1.00005 gives 1.0001 and -1.00005 gives -1.0001, where
        ' the default banker's rounding would give 1.0000.
        Dim rd = Math.Round(value, 4, MidpointRounding.AwayFromZero)

        Return rd
    End Function

    ''' <summary>
    ''' Each decimal digit becomes one byte holding its value, so 1234 gives {1,2,3,4}. The PIN must
    ''' have at most four digits. A PIN with a leading zero, such as 0123, arrives as 123 and is
    ''' padded back to four digits.
    ''' </summary>
    Public Function GetIntArray(ByVal num As Integer) As Byte()
        Dim listOfInts As List(Of Byte) = New List(Of Byte)()
        ' "D4" pads only up to four digits, so 12345 yields five characters. A negative PIN adds a
        ' leading minus sign, which makes the hex parse below throw FormatException.
        For Each digit As Char In num.ToString("D4")
            ' For the characters 0 to 9, reading a digit as hex gives the same value as reading it
            ' as decimal.
            listOfInts.Add(CByte(Convert.ToInt32("0x" & digit, 16)))
        Next

        ' This catches PINs with more than four digits, for example 12345 gives a count of 5 and
        ' throws.
        If listOfInts.Count <> 4 Then
            Throw New Exception("Fatal error! 4 bytes expected, got " & listOfInts.Count)
        End If

        Return listOfInts.ToArray()
    End Function

End Class
