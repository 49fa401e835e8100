' Controls a Windows service through WindowsManager, judging its state by whether
' ServiceExecutable runs from ServicePath. Toggle starts the service when that process is absent
' and otherwise stops it, falling back to killing the process; Stop kills it directly. Each step
' sets Status and raises StatusChanged. IsServiceRunning reloads ServicePath from the configured
' WinServicePath on every call, so Stop and SendCommand use that path, while Toggle uses whatever
' ServicePath holds at the time: the constructor's value until IsServiceRunning has run.
Imports CommonAPI.Management
Imports System.IO
Imports CommonAPIGlobals

Public Class ServiceManager : Implements IServiceManager
    Property ServiceName As String Implements IServiceManager.ServiceName
    Property ServicePath As String Implements IServiceManager.ServicePath
    Property ServiceExecutable As String Implements IServiceManager.ServiceExecutable
    Property Status As ServiceStatus Implements IServiceManager.Status

    Public Sub New(ServicePath As String, ServiceExecutable As String, ServiceName As String)
        Me.ServiceExecutable = ServiceExecutable
        Me.ServicePath = ServicePath
        Me.ServiceName = ServiceName
    End Sub
    ''' <summary>
    ''' Runs IsServiceRunning first, which can raise a Running or Error event as a side effect, and
    ''' sends the command only if the process is found.
    ''' </summary>
    Public Function SendCommand(cmd As CommonAPIGlobals.SDCInternalCommands) As Boolean Implements IServiceManager.SendCommand
        Dim wm As New CommonAPI.Management.WindowsManager
        If IsServiceRunning() Then
            SendCommand = wm.SendCustomCommand(ServiceName, cmd)
        Else
            Return False
        End If
    End Function

    Public Function IsServiceRunning() As Boolean Implements IServiceManager.IsServiceRunning
        Dim wm As New CommonAPI.Management.WindowsManager
        Try
            ' ServicePath is replaced from configuration on every call, overriding the
            ' constructor's value for all later members.
            ServicePath = AppConfiguration.GetInstance.WinServicePath

            If wm.IsProcessRunning(ServiceExecutable, ServicePath) Then
                Status = ServiceStatus.Running
                RaiseEvent StatusChanged(Status)
                Return True
            Else
                ' When the process is absent, Status keeps its previous value and no event is
                ' raised.
                Return False
            End If
        Catch ex As Exception
            Status = ServiceStatus.[Error]
            RaiseEvent StatusChanged(Status)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Elevates if needed and rejects an empty or missing executable. It then starts the service if
    ''' its process is absent, and otherwise stops it with a kill as fallback. Every failure inside
    ''' ends in a kill attempt. Returns True once the service runs after a start, or is stopped or
    ''' killed after a stop.
    ''' </summary>
    Public Function Toggle() As Boolean Implements IServiceManager.Toggle
        ServiceHelper.RelaunchIfNotAdmin()
        ' An empty path or executable name returns False with no notification, unlike a missing
        ' file.
        If String.IsNullOrEmpty(ServicePath) Or String.IsNullOrEmpty(ServiceExecutable) Then
            Return False
        ElseIf File.Exists(Path.Combine(ServicePath, ServiceExecutable)) = False Then
            NotificationsController.Notify("App does not exist @ " & Path.Combine(ServicePath, ServiceExecutable), "Error")
            Return False
        End If

        Dim wm As New CommonAPI.Management.WindowsManager
        Try
            If wm.IsProcessRunning(ServiceExecutable, ServicePath) = False Then
                ' Starting is announced without being stored in Status.
                RaiseEvent StatusChanged(ServiceStatus.Starting)
                wm.StartService(ServiceName)
                ' If the process is not seen right after StartService, Toggle returns False with
                ' Status unchanged and no further event.
                If wm.IsProcessRunning(ServiceExecutable, ServicePath) Then
                    Status = ServiceStatus.Running
                    RaiseEvent StatusChanged(ServiceStatus.Running)
                    Toggle = True
                End If
            Else
                Try
                    Status = ServiceStatus.Stopping
                    RaiseEvent StatusChanged(ServiceStatus.Stopping)
                    wm.StopService(ServiceName)
                    If wm.IsProcessRunning(ServiceExecutable, ServicePath) = False Then
                        Status = ServiceStatus.Stopped
                        RaiseEvent StatusChanged(ServiceStatus.Stopped)
                    End If
                Catch ex As Exception
                    ' A failing StopService moves straight to killing; an exception inside this
                    ' fallback is swallowed, so the still-running check below runs either way.
                    Try
                        Status = ServiceStatus.Killing
                        RaiseEvent StatusChanged(ServiceStatus.Killing)
                        If wm.KillProcess(ServiceExecutable, ServicePath) Then
                            Status = ServiceStatus.Killed
                            RaiseEvent StatusChanged(ServiceStatus.Killed)
                        Else
                            Status = ServiceStatus.[Error]
                            RaiseEvent StatusChanged(ServiceStatus.[Error])
                        End If
                    Catch exx As Exception
                    End Try
                End Try
                ' A service still running after the stop above is killed. The final event then
                ' comes from the KillProcess result: Killed or Error.
                If wm.IsProcessRunning(ServiceExecutable, ServicePath) Then
                    Status = ServiceStatus.Killing
                    RaiseEvent StatusChanged(ServiceStatus.Killing)
                    If wm.KillProcess(ServiceExecutable, ServicePath) Then
                        Status = ServiceStatus.Killed
                        RaiseEvent StatusChanged(ServiceStatus.Killed)
                    Else
                        Status = ServiceStatus.[Error]
                        RaiseEvent StatusChanged(ServiceStatus.[Error])
                    End If
                End If
                ' The result follows the last state. Stopped or Killed give True, and Error gives
                ' False. For example, if StopService returns but the process is still seen and
                ' KillProcess then fails, Status is Error and the result is False.
                Toggle = Status <> ServiceStatus.[Error]
            End If
        Catch ex As Exception
            Try
                Status = ServiceStatus.Killing
                RaiseEvent StatusChanged(ServiceStatus.Killing)
                If wm.KillProcess(ServiceExecutable, ServicePath) Then
                    Status = ServiceStatus.Killed
                    RaiseEvent StatusChanged(ServiceStatus.Killed)
                Else
                    Status = ServiceStatus.[Error]
                    RaiseEvent StatusChanged(ServiceStatus.[Error])
                End If
            Catch exx As Exception
                Status = ServiceStatus.[Error]
                RaiseEvent StatusChanged(ServiceStatus.[Error])
            End Try
        End Try
    End Function
    Public Sub Start() Implements IServiceManager.Start
        Throw New NotImplementedException()
    End Sub
    Public Sub [Stop]() Implements IServiceManager.Stop
        ' Acts only when IsServiceRunning finds the process, which also refreshes ServicePath. It
        ' kills the process at once instead of stopping the service first.
        If IsServiceRunning() Then
            Status = ServiceStatus.Killing
            RaiseEvent StatusChanged(ServiceStatus.Killing)
            Dim wm As New CommonAPI.Management.WindowsManager
            If wm.KillProcess(ServiceExecutable, ServicePath) Then
                Status = ServiceStatus.Killed
                RaiseEvent StatusChanged(ServiceStatus.Killed)
            Else
                Status = ServiceStatus.[Error]
                RaiseEvent StatusChanged(ServiceStatus.[Error])
            End If
        End If
    End Sub
    Public Event StatusChanged(status As ServiceStatus) Implements IServiceManager.StatusChanged
    Public Sub Pause() Implements IServiceManager.Pause
        Throw New NotImplementedException()
    End Sub
    ''' <summary>
    ''' Unlike OwinManager, which checks its port, this member always throws on this type.
    ''' </summary>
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
