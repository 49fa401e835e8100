' Stand-in for the pcsc-sharp packages PCSC and PCSC.Iso7816, which no registry here serves:
' only the members that the two ESDCFixture classes call, over the system's PC/SC library
' libpcsclite.so.1. On 64-bit Linux its DWORD and LONG are 64 bits wide, hence IntPtr below.
Imports System.Runtime.InteropServices

Public Enum SCardScope
    User = 0
End Enum

Public Enum SCardShareMode
    [Shared] = 2
End Enum

<Flags>
Public Enum SCardProtocol
    T0 = 1
    T1 = 2
    Any = 3
End Enum

Public Class PCSCException
    Inherits Exception
    Public Sub New(call_ As String, rc As IntPtr)
        MyBase.New(call_ & " failed: 0x" & rc.ToInt64().ToString("X8"))
    End Sub
End Class

Friend Module NativeMethods
    Private Const Lib_ = "libpcsclite.so.1"
    <DllImport(Lib_)> Function SCardEstablishContext(scope As IntPtr, r1 As IntPtr, r2 As IntPtr, ByRef context As IntPtr) As IntPtr
    End Function
    <DllImport(Lib_)> Function SCardListReaders(context As IntPtr, groups As String, readers As Byte(), ByRef length As IntPtr) As IntPtr
    End Function
    <DllImport(Lib_)> Function SCardConnect(context As IntPtr, reader As String, shareMode As IntPtr, protocols As IntPtr, ByRef card As IntPtr, ByRef activeProtocol As IntPtr) As IntPtr
    End Function
    <DllImport(Lib_)> Function SCardReleaseContext(context As IntPtr) As IntPtr
    End Function
    <DllImport(Lib_)> Function SCardDisconnect(card As IntPtr, disposition As IntPtr) As IntPtr
    End Function
    <DllImport(Lib_)> Function SCardTransmit(card As IntPtr, sendPci As IntPtr(), send As Byte(), sendLength As IntPtr, recvPci As IntPtr, recv As Byte(), ByRef recvLength As IntPtr) As IntPtr
    End Function

    Sub Check(call_ As String, rc As IntPtr)
        If rc <> IntPtr.Zero Then Throw New PCSCException(call_, rc)
    End Sub
End Module

Public Interface ISCardContext
    Inherits IDisposable
    ReadOnly Property Handle As IntPtr
    Sub Establish(scope As SCardScope)
    Function GetReaders() As String()
End Interface

Public Class SCardContext
    Implements ISCardContext

    Private Const NoReadersAvailable As Long = &H8010002EL

    Public ReadOnly Property Handle As IntPtr Implements ISCardContext.Handle

    Public Sub Establish(scope As SCardScope) Implements ISCardContext.Establish
        Check("SCardEstablishContext", SCardEstablishContext(New IntPtr(scope), IntPtr.Zero, IntPtr.Zero, _Handle))
    End Sub

    ''' <summary>
    ''' The names of the readers pcscd knows; none when it has no reader.
    ''' </summary>
    Public Function GetReaders() As String() Implements ISCardContext.GetReaders
        Dim length As IntPtr
        Dim rc = SCardListReaders(Handle, Nothing, Nothing, length)
        If rc.ToInt64() = NoReadersAvailable Then Return New String() {}
        Check("SCardListReaders", rc)
        Dim buffer(length.ToInt32() - 1) As Byte
        Check("SCardListReaders", SCardListReaders(Handle, Nothing, buffer, length))
        Return Text.Encoding.ASCII.GetString(buffer).Split(New Char() {ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Releases the context; pcscd then disconnects the cards connected through it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Handle = IntPtr.Zero Then Return
        SCardReleaseContext(Handle)
        _Handle = IntPtr.Zero
    End Sub
End Class
