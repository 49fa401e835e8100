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
''' Values are explicit and not contiguous: Unavailable is -1 and Error is 10. Code storing or
''' comparing the numbers must use these exact values.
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
    ''' iSSecureElement is ByRef, so an implementation can set it for the caller.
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

Public Class AppConfiguration
    ''' <summary>
    ''' Member names are case-insensitive. The lowercase name maps to the casing first used, which
    ''' is the key in settings.
    ''' </summary>
    Public Class DynamicSettings
        Inherits System.Dynamic.DynamicObject

        Private Property settings As Dictionary(Of String, Object)
        Private Property _settingsLower As Dictionary(Of String, String)
        Public Sub New()
            settings = New Dictionary(Of String, Object)
            _settingsLower = New Dictionary(Of String, String)
        End Sub


        Public Overrides Function TryConvert(binder As System.Dynamic.ConvertBinder, ByRef result As Object) As Boolean

            Return MyBase.TryConvert(binder, result)
        End Function

        ''' <summary>
        ''' Returning True with Nothing means reading an unknown setting never raises a binder
        ''' error.
        ''' </summary>
        Public Overrides Function TryGetMember(binder As System.Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
            If _settingsLower.ContainsKey(binder.Name.ToLower) Then
                Dim _x = _settingsLower(binder.Name.ToLower)
                result = settings(_settingsLower(binder.Name.ToLower))
                Return True
            Else
                result = Nothing
                Return True
            End If

        End Function

        Public Overrides Function TrySetMember(binder As System.Dynamic.SetMemberBinder, value As Object) As Boolean
            If Not _settingsLower.ContainsKey(binder.Name.ToLower) Then
                _settingsLower.Add(binder.Name.ToLower, binder.Name)
                settings.Add(binder.Name, value)
                Return True
            Else
                ' If a name is set as "Port" and later as "port", reads under any casing return
                ' the latest value. The "Port" entry stays in settings and is still listed by
                ' GetDynamicMemberNames.
                settings(binder.Name) = value
                _settingsLower(binder.Name.ToLower) = binder.Name
                Return True
            End If

        End Function

        ''' <summary>
        ''' Lists the base names, the reflected public properties of this type, and then the setting
        ''' keys in their stored casing.
        ''' </summary>
        Public Overrides Function GetDynamicMemberNames() As System.Collections.Generic.IEnumerable(Of String)
            Dim ret As New List(Of String)
            ret.AddRange(MyBase.GetDynamicMemberNames)
            For Each prop In Me.GetType.GetProperties
                ret.Add(prop.Name)
            Next

            ret.AddRange(settings.Keys)
            Return ret

        End Function

    End Class
End Class
