' Declares the contracts the rest of the program codes against: a two-method logger, a controller
' for a service's lifecycle that reports each transition through StatusChanged, and smart-card
' access where a reader is obtained first and PIN-taking operations build on it.
Imports System.CodeDom.Compiler
Imports System.IO.IsolatedStorage
Imports System.Reflection
Imports System.Xml.Serialization
Imports CommonAPI
Imports Newtonsoft.Json

Public Interface ILogger
    Sub Log(ByVal message As String)
    Sub LogError(ByVal message As String)

End Interface

Public Interface IServiceManager

    Property ServiceName As String
    Property ServicePath As String
    Property ServiceExecutable As String
    Function IsServiceRunning() As Boolean
    Property Status As ServiceStatus
    Overloads Function Toggle() As Boolean
    Overloads Sub Start()
    Overloads Sub [Stop]()
    Overloads Sub Pause()
    Overloads Sub [Resume]()
    Overloads Function IsAvailable() As Boolean
    Overloads Function Execute(methodName As String, ParamArray params As Object()) As Object
    Overloads Function SendCommand(cmd As CommonAPIGlobals.SDCInternalCommands) As Boolean
    Event StatusChanged(status As ServiceStatus)

End Interface

''' <summary>
''' Values are not contiguous: Unavailable sits below Default at -1 and Error is 10, so code should
''' not treat the numbers as a continuous range.
''' </summary>
Public Enum ServiceStatus
    Unavailable = -1
    [Default] = 0
    Starting = 1
    Running = 2
    [Stopping] = 3
    Stopped = 4
    Killing = 5
    Killed = 6
    [Error] = 10
End Enum

Public Interface ISDCReader
    ''' <summary>
    ''' The flag is ByRef, so an implementation can hand back a second result through it alongside
    ''' the reader.
    ''' </summary>
    Function GetReader(ByRef iSSecureElement As Boolean) As PCSC.Iso7816.IIsoReader

End Interface

Public Interface ISDCFixture
    Inherits ISDCReader
    Function IsAvailable(ByVal PIN As String) As Boolean
    Function ExportTaxCorePublicKey(ByVal PIN As String) As Byte()
    Function ExportCertificate(ByVal PIN As String) As Byte()
    Function IsPINCorrect(ByVal PIN As String) As Boolean
End Interface
