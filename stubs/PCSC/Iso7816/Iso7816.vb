' Stand-in for the pcsc-sharp package PCSC.Iso7816 (see ../PCSC.vb): ISO 7816-4 command APDUs
' sent through pcscd, and their responses.
Namespace Iso7816

    Public Enum IsoCase
        Case3Short = 2
        Case4Short = 3
        Case2Extended = 4
        Case3Extended = 5
        Case4Extended = 6
    End Enum

    Public Enum InstructionCode As Byte
        SelectFile = &HA4
    End Enum

    Public Class CommandApdu
        Public Property IsoCase As IsoCase
        Public Property CLA As Byte
        Public Property INS As Byte
        Public Property P1 As Byte
        Public Property P2 As Byte
        Public Property Data As Byte() = New Byte() {}

        ''' <summary>
        ''' The encoding is the same for either protocol.
        ''' </summary>
        Public Sub New(isoCase As IsoCase, protocol As SCardProtocol)
            Me.IsoCase = isoCase
        End Sub

        Public Property Instruction As InstructionCode
            Get
                Return CType(INS, InstructionCode)
            End Get
            Set(value As InstructionCode)
                INS = value
            End Set
        End Property

        ''' <summary>
        ''' The header, then Lc and the data when there are any, then Le = 0 (as much as the
        ''' card has) for cases 2 and 4; extended cases take a zero byte and two-byte lengths.
        ''' </summary>
        Public Function ToArray() As Byte()
            Dim extended = IsoCase >= IsoCase.Case2Extended
            Dim bytes As New List(Of Byte) From {CLA, INS, P1, P2}
            Dim data = If(Me.Data, New Byte() {})
            If extended Then bytes.Add(0)
            If data.Length > 0 Then
                If extended Then bytes.Add(CByte(data.Length >> 8))
                bytes.Add(CByte(data.Length And &HFF))
                bytes.AddRange(data)
            End If
            Select Case IsoCase
                Case IsoCase.Case4Short
                    bytes.Add(0)
                Case IsoCase.Case2Extended, IsoCase.Case4Extended
                    bytes.AddRange({0, 0})
            End Select
            Return bytes.ToArray()
        End Function
    End Class

    Public Class Response
        Private ReadOnly _data As Byte()
        Public ReadOnly Property SW1 As Byte
        Public ReadOnly Property SW2 As Byte

        Public Sub New(raw As Byte())
            _data = raw.Take(raw.Length - 2).ToArray()
            _SW1 = raw(raw.Length - 2)
            _SW2 = raw(raw.Length - 1)
        End Sub

        Public ReadOnly Property StatusWord As Integer
            Get
                Return (CInt(SW1) << 8) Or SW2
            End Get
        End Property

        Public Function GetData() As Byte()
            Return _data
        End Function
    End Class

    Public Interface IIsoReader
        Inherits IDisposable
        ReadOnly Property ActiveProtocol As SCardProtocol
        Sub Connect(readerName As String, mode As SCardShareMode, protocol As SCardProtocol)
        Function Transmit(command As CommandApdu) As Response
    End Interface

    Public Class IsoReader
        Implements IIsoReader

        Private ReadOnly _context As ISCardContext
        Private ReadOnly _releaseContext As Boolean
        Private _card As IntPtr

        Public Sub New(context As ISCardContext, releaseContextOnDispose As Boolean)
            _context = context
            _releaseContext = releaseContextOnDispose
        End Sub

        Public ReadOnly Property ActiveProtocol As SCardProtocol Implements IIsoReader.ActiveProtocol

        Public Sub Connect(readerName As String, mode As SCardShareMode, protocol As SCardProtocol) Implements IIsoReader.Connect
            Dim active As IntPtr
            Check("SCardConnect", SCardConnect(_context.Handle, readerName, New IntPtr(mode), New IntPtr(protocol), _card, active))
            _ActiveProtocol = CType(active.ToInt32(), SCardProtocol)
        End Sub

        Public Function Transmit(command As CommandApdu) As Response Implements IIsoReader.Transmit
            Dim send = command.ToArray()
            ' SCARD_IO_REQUEST: the protocol, then the structure's size (two longs).
            Dim pci = {New IntPtr(ActiveProtocol), New IntPtr(2 * IntPtr.Size)}
            Dim received(65537) As Byte
            Dim length As New IntPtr(received.Length)
            ' Sends the command once and returns the raw reply, status bytes included.
            ' pcsc-sharp's IsoReader differs: on SW1 0x61 it fetches the remaining data with GET
            ' RESPONSE, and on 0x6C it sends the command again with the length the card names.
            Check("SCardTransmit", SCardTransmit(_card, pci, send, New IntPtr(send.Length), IntPtr.Zero, received, length))
            Return New Response(received.Take(length.ToInt32()).ToArray())
        End Function

        ''' <summary>
        ''' Leaves the card as it is and disconnects from it; a later Connect connects again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _card <> IntPtr.Zero Then SCardDisconnect(_card, IntPtr.Zero)
            _card = IntPtr.Zero
            If _releaseContext Then _context.Dispose()
        End Sub
    End Class

End Namespace
