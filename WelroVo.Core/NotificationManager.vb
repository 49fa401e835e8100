' Wraps a web Server behind IServiceManager and uses ws.running as the source of truth. Toggle
' stops a running server or starts a stopped one, and each change is reflected in Status and
' raised through StatusChanged. The address and port come from AppConfiguration, and the name
' comes from the constructor. The src folder under the base directory is passed to the server as
' its path. IsAvailable only checks that the configured port is free.
Imports System.Net
Imports System.Net.Sockets
Imports WelroVo.WebServer
Imports System.IO
Imports CommonAPI

Public Class NotificationManager
    Implements IServiceManager
    ''' <summary>
    ''' There is one Server per manager, created with the instance, and IsServiceRunning, Toggle,
    ''' Start and Stop all act on it.
    ''' </summary>
    Public Property ws As New Server

    Public Sub New(ByVal ServicePath As String, ByVal ServiceExecutable As String, ServiceName As String)
        Me.ServiceExecutable = ServiceExecutable
        Me.ServicePath = ServicePath
        Me.ServiceName = ServiceName
    End Sub


    Public Property ServiceName As String Implements IServiceManager.ServiceName

    Public Property ServicePath As String Implements IServiceManager.ServicePath

    Public Property ServiceExecutable As String Implements IServiceManager.ServiceExecutable

    Public Property Status As ServiceStatus Implements IServiceManager.Status

    Public Function SendCommand(cmd As CommonAPIGlobals.SDCInternalCommands) As Boolean Implements IServiceManager.SendCommand

    End Function

    Public Function IsServiceRunning() As Boolean Implements IServiceManager.IsServiceRunning
        Return ws.running
    End Function
    ''' <summary>
    ''' Stopping raises Stopped before ws.stop runs, and raises it again once ws.running reads
    ''' False. Starting raises Starting, then Running or Error depending on ws.running afterwards,
    ''' so an exception from start ends in Error instead of reaching the caller.
    ''' </summary>
    Public Function Toggle() As Boolean Implements IServiceManager.Toggle
        ServiceHelper.RelaunchIfNotAdmin()
        If ws.running Then
            Debug.WriteLine("Trying to stop Notifications server...")
            Status = ServiceStatus.Stopped
            RaiseEvent StatusChanged(ServiceStatus.Stopped)
            ws.stop()
            If Not ws.running Then
                Debug.WriteLine("Notifications server stopped...")
                Status = ServiceStatus.Stopped
                RaiseEvent StatusChanged(ServiceStatus.Stopped)
            End If
        Else
            Try
                Debug.WriteLine("Trying to start Notifications server...")
                Status = ServiceStatus.Starting
                RaiseEvent StatusChanged(ServiceStatus.Starting)
                Dim addr = Nothing

                If AppConfiguration.GetInstance().ServerAddress = "http://localhost" Or AppConfiguration.GetInstance().ServerAddress = "localhost" Or AppConfiguration.GetInstance().ServerAddress = "*" Or AppConfiguration.GetInstance().ServerAddress = "http://*" Then
                    addr = IPAddress.Parse("127.0.0.1")
                Else
                    addr = IPAddress.Parse(AppConfiguration.GetInstance().ServerAddress)
                End If
                ws.start(addr, AppConfiguration.GetInstance().ServerPort, 100, AppDomain.CurrentDomain.BaseDirectory + "\src\", ServiceName)
            Catch ex As Exception
                Debug.WriteLine("Error while trying to start Notifications server...Reason: " & ex.Message)
            End Try

            If ws.running Then
                Status = ServiceStatus.Running
                RaiseEvent StatusChanged(ServiceStatus.Running)
                Debug.WriteLine("Notifications server successfully started...")
            Else
                Status = ServiceStatus.Error
                RaiseEvent StatusChanged(ServiceStatus.Error)
                Debug.WriteLine("Notifications server could not be started...")
            End If

        End If
    End Function
    ''' <summary>
    ''' This overload uses caller-supplied values, but it leaves Status unchanged and raises no
    ''' event, so Status can disagree with IsServiceRunning.
    ''' </summary>
    Public Sub Start(ipaddress As IPAddress, port As String, connectionLimit As Integer, path As String)
        ws.start(ipaddress, port, connectionLimit, path, ServiceName)
    End Sub

    Private Sub IServiceManager_Start() Implements IServiceManager.Start

    End Sub

    ''' <summary>
    ''' Listeners are told Stopped before ws.stop runs, and any exception from stopping is
    ''' discarded.
    ''' </summary>
    Public Sub [Stop]() Implements IServiceManager.Stop
        Try
            If ws.running = True Or True Then
                Status = ServiceStatus.Stopped

                RaiseEvent StatusChanged(ServiceStatus.Stopped)
                ws.stop()
            End If
        Catch ex As Exception

        End Try


    End Sub

    Public Event StatusChanged(ByVal status As ServiceStatus) Implements IServiceManager.StatusChanged
    Public Sub Pause() Implements IServiceManager.Pause

    End Sub

    ''' <summary>
    ''' Status is set to Unavailable when the configured port is taken, but it is left unchanged
    ''' when the port is free.
    ''' </summary>
    Public Function IsAvailable() As Boolean Implements IServiceManager.IsAvailable
        If Not NetworkHelper.IsPortAvailable(AppConfiguration.GetInstance().ServerPort, True) Then
            Status = ServiceStatus.Unavailable
            Return False
        End If

        Return True
    End Function

    Public Sub [Resume]() Implements IServiceManager.Resume

    End Sub

    Public Function Execute(methodName As String, ParamArray params() As Object) As Object Implements IServiceManager.Execute

    End Function
End Class
