' Shared helpers for the tests: locating and launching the programs built under stubs/, polling
' for a condition, and making free ports and temporary folders. Card runs make-card.sh once into
' its folder. It then runs the card program into a virtual reader and waits until ESDCFixture can
' read the certificate. CardCollection lets xUnit share one Card across every class in the "card"
' collection. Parallel runs are off for the whole assembly because tests share configuration,
' ports and the card.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports WelroVo.Core
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in programs of stubs/ for the tests, and waits for them.
''' </summary>
Public Module Stubs
    ''' <summary>
    ''' Four levels above the output folder, reaching the folder that holds stubs/.
    ''' </summary>
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    Public Function StubFolder(name As String) As String
        Return Path.Combine(Root, "stubs", name, "bin", "Debug", "net48")
    End Function

    Public Function StartStub(name As String, exe As String, ParamArray args As String()) As Process
        ' Runs the program under mono; only its path is quoted, so each argument must be free of
        ' spaces to arrive as one.
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(StubFolder(name), exe) & """ " & String.Join(" ", args)) With {.UseShellExecute = False})
    End Function

    Public Sub WaitFor(condition As Func(Of Boolean))
        ' Polls up to 100 times 100 ms apart, about 10 seconds in all, then throws.
        For i = 1 To 100
            If condition() Then Return
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException()
    End Sub

    Public Function FreePort() As Integer
        ' Binding port 0 lets the system choose a free port; the listener is stopped again so the
        ' caller can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Function NewFolder() As String
        NewFolder = Path.Combine(Path.GetTempPath(), "welrovo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(NewFolder)
    End Function

    Public Function OpenHandles() As Integer
        ' Counts the entries of /proc/self/fd, one per open file descriptor of this process on
        ' Linux.
        Return Directory.GetFiles("/proc/self/fd").Length
    End Function
End Module

''' <summary>
''' The stand-in TaxCore card in pcscd's virtual reader, made by stubs/card/make-card.sh.
''' </summary>
Public Class Card
    Implements IDisposable

    Public Const PIN As String = "1234"
    ''' <summary>
    ''' Shared, so every Card uses the one folder created when the type is first used.
    ''' </summary>
    Public Shared ReadOnly Folder As String = NewFolder()
    Private process As Process

    Public Sub New()
        Process.Start("bash", Path.Combine(Root, "stubs", "card", "make-card.sh") & " " & Folder).WaitForExit()
        Insert()
    End Sub

    Public Shared ReadOnly Property Certificate As Byte()
        Get
            Return File.ReadAllBytes(Path.Combine(Folder, "certificate.der"))
        End Get
    End Property

    Public Shared ReadOnly Property TaxCoreKey As Byte()
        Get
            Return File.ReadAllBytes(Path.Combine(Folder, "taxcore.key"))
        End Get
    End Property

    ''' <summary>
    ''' Into the first virtual reader (vpcd's port 35963), or the second (35964).
    ''' </summary>
    Public Sub Insert(Optional port As String = "35963")
        process = StartStub("card", "TaxCoreCard.exe", PIN, Path.Combine(Folder, "certificate.der"), Path.Combine(Folder, "taxcore.key"), port)
        ' Blocks until a certificate can be exported with the PIN, meaning the reader now sees the
        ' card.
        WaitFor(Function() New ESDCFixture().ExportCertificate(PIN) IsNot Nothing)
    End Sub

    Public Sub Remove()
        process.Kill()
        process.WaitForExit()
        ' Waits until the certificate can no longer be exported, so callers see the card as gone.
        WaitFor(Function() New ESDCFixture().ExportCertificate(PIN) Is Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
    End Sub
End Class

<CollectionDefinition("card")>
Public Class CardCollection
    Implements ICollectionFixture(Of Card)
End Class
