' Tracks and toggles a hosted web site and its backing process through the CommonAPI management
' helpers. IsServiceRunning first forces elevation through ServiceHelper, then asks WindowsManager
' whether ServiceExecutable is running from ServicePath. SendCommand sends a custom command to the
' Windows service named ServiceName only when that check passes. Toggle starts the site when its
' state is neither "Running" nor "Started" and stops it otherwise, updating Status and raising
' StatusChanged.
Imports WelroVo.Core.ServiceStatus

''' <summary>
''' Controls the "WelroVo" web site and checks for a running process made of ServiceExecutable and
''' ServicePath.
''' </summary>
Public Class WebServiceManager
    Implements IServiceManager

    Public Event StatusChanged(Status As ServiceStatus) Implements IServiceManager.StatusChanged

    Public Property ServiceName As String Implements IServiceManager.ServiceName

    Public Property ServicePath As String Implements IServiceManager.ServicePath
    Public Property ServiceExecutable As String Implements IServiceManager.ServiceExecutable
    Public Property webCoreProcess As Process = Nothing
    Public Property Status As ServiceStatus Implements IServiceManager.Status

    Public Sub New(ServicePath As String, ServiceExecutable As String, ServiceName As String)

        Me.ServiceExecutable = ServiceExecutable
        Me.ServicePath = ServicePath
        Me.ServiceName = ServiceName
    End Sub


    ''' <summary>
    ''' The enum is sent as its integer value in text form, so a member valued 130 is sent as "130".
    ''' When the process is not running, nothing is sent and the result stays False.
    ''' </summary>
    Friend Function SendCommand(cmd As CommonAPIGlobals.SDCInternalCommands) As Boolean Implements IServiceManager.SendCommand
        Dim rtn As Boolean

        Dim windowsManager As New CommonAPI.Management.WindowsManager()

        If IsServiceRunning() Then

            rtn = windowsManager.SendCustomCommand(ServiceName, CStr(CInt(cmd)))
        Else
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' In a non-elevated process RelaunchIfNotAdmin ends the process, so the lookup below runs only
    ''' when elevated.
    ''' </summary>
    Public Function IsServiceRunning() As Boolean Implements IServiceManager.IsServiceRunning
        ServiceHelper.RelaunchIfNotAdmin()

        Dim windowsManager As New CommonAPI.Management.WindowsManager()
        Try
            If windowsManager.IsProcessRunning(ServiceExecutable, ServicePath) Then
                Return True
            Else
            End If

        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

    Public Sub [Stop]() Implements IServiceManager.Stop
        Throw New NotImplementedException()
    End Sub

    Public Sub Pause() Implements IServiceManager.Pause
        Throw New NotImplementedException()

    End Sub

    Public Sub Start() Implements IServiceManager.Start
        Throw New NotImplementedException()

    End Sub

    ''' <summary>
    ''' Elevation is forced before any site is touched. If the site does not exist, no status
    ''' changes, no event fires and False is returned.
    ''' </summary>
    Public Function Toggle() As Boolean Implements IServiceManager.Toggle
        Dim webManager As New CommonAPI.Management.WebManager()
        ServiceHelper.RelaunchIfNotAdmin()

        Dim rtn As Boolean

        If webManager.doesSiteExists("WelroVo") Then
            Dim WelroVoSite As CommonAPI.JaltavelSite
            Dim currentState As String
            WelroVoSite = webManager.GetSite("WelroVo")
            currentState = webManager.GetSiteState("WelroVo").ToString()
            ' The state is compared as text, so any value other than these two leads to a start.
            If currentState <> "Running" And currentState <> "Started" Then

                webManager.StartSite("WelroVo")
                ' Only Starting is reported here, and nothing in this class later moves Status to
                ' Running.
                Status = ServiceStatus.Starting
                RaiseEvent StatusChanged(ServiceStatus.Starting)
                rtn = True
            Else
                webManager.StopSite("WelroVo")
                Status = ServiceStatus.Stopped
                RaiseEvent StatusChanged(ServiceStatus.Stopped)
                rtn = True
            End If
        Else
        End If


        Return rtn
    End Function

    Public Function IsAvailable() As Boolean Implements IServiceManager.IsAvailable
        Throw New NotImplementedException()
    End Function

    Public Sub [Resume]() Implements IServiceManager.Resume
        Throw New NotImplementedException()

    End Sub

    Public Function Execute(methodName As String, ParamArray params() As Object) As Object Implements IServiceManager.Execute
        Throw New NotImplementedException()
    End Function

End Class
