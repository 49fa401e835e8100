' Stand-in for the device: the TaxCore signing card, plugged into pcscd's virtual reader
' (vsmartcard-vpcd) over its socket on 127.0.0.1. Its PIN, certificate (DER) and TaxCore public
' key are its input:  mono TaxCoreCard.exe PIN certificate.der taxcore.key [port]
Imports System.IO
Imports System.Net.Sockets

Module Card
    ' T=1, no historical bytes.
    ReadOnly Atr As Byte() = {&H3B, &H80, &H80, &H1, &H1}
    ReadOnly Aid As Byte() = {&HA0, &H0, &H0, &H7, &H48, &H46, &H4A, &H49, &H2D, &H54, &H61, &H78, &H43, &H6F, &H72, &H65}
    ReadOnly Ok As Byte() = {&H90, &H0}

    Private pin As Byte()
    Private certificate As Byte()
    Private taxCoreKey As Byte()
    Private verified As Boolean

    Function Main(args As String()) As Integer
        pin = args(0).Select(Function(c) CByte(Convert.ToInt32(c.ToString(), 16))).ToArray()
        certificate = File.ReadAllBytes(args(1))
        taxCoreKey = File.ReadAllBytes(args(2))
        Dim port = If(args.Length > 3, CInt(args(3)), 35963)
        Using client As New TcpClient("127.0.0.1", port), stream = client.GetStream()
            Do
                Dim header = ReadExactly(stream, 2)
                If header Is Nothing Then Return 0
                Dim message = ReadExactly(stream, header(0) * 256 + header(1))
                If message Is Nothing Then Return 0
                Dim reply As Byte() = Nothing
                If message.Length = 1 Then
                    ' Control codes: 0 power off, 1 power on, 2 reset, 4 send the ATR (also
                    ' asked by vpcd's presence checks, so it keeps the PIN verified).
                    If message(0) = 4 Then reply = Atr Else verified = False
                Else
                    reply = Answer(message)
                End If
                If reply IsNot Nothing Then
                    stream.Write({CByte(reply.Length >> 8), CByte(reply.Length And &HFF)}, 0, 2)
                    stream.Write(reply, 0, reply.Length)
                End If
            Loop
        End Using
    End Function

    Function Answer(apdu As Byte()) As Byte()
        Dim cla = apdu(0), ins = apdu(1)
        If cla = &H0 AndAlso ins = &HA4 Then
            verified = False
            Return If(CommandData(apdu).SequenceEqual(Aid), Ok, {&H6A, &H82})
        End If
        If cla <> &H88 Then Return {&H6E, &H0}
        Select Case ins
            Case &H11
                verified = CommandData(apdu).SequenceEqual(pin)
                Return If(verified, Ok, {&H63, &HC0})
            Case &H4
                Return certificate.Concat(Ok).ToArray()
            Case &H7
                ' The key comes back only to a command that expects data (Le).
                If Not HasLe(apdu) Then Return {&H67, &H0}
                Return If(verified, taxCoreKey.Concat(Ok).ToArray(), {&H69, &H82})
        End Select
        Return {&H6D, &H0}
    End Function

    ''' <summary>
    ''' Whether a short or extended command APDU ends with Le, after its data if it has any.
    ''' </summary>
    Function HasLe(apdu As Byte()) As Boolean
        If apdu.Length <= 5 Then Return apdu.Length = 5
        If apdu(4) <> 0 Then Return apdu.Length > 5 + apdu(4)
        Return apdu.Length = 7 OrElse apdu.Length > 7 + apdu(5) * 256 + apdu(6)
    End Function

    ''' <summary>
    ''' The data field of a short or extended command APDU; empty when it has none.
    ''' </summary>
    Function CommandData(apdu As Byte()) As Byte()
        If apdu.Length <= 5 Then Return New Byte() {}
        If apdu(4) <> 0 Then Return apdu.Skip(5).Take(apdu(4)).ToArray()
        If apdu.Length <= 7 Then Return New Byte() {}
        Return apdu.Skip(7).Take(apdu(5) * 256 + apdu(6)).ToArray()
    End Function

    Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function
End Module
