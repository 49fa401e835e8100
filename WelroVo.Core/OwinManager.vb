' Manages a local web host process and reads or updates invoice records through its HTTP API.
' Toggle starts the host executable from the configured web service path or kills the process it
' holds, and Stop finds the host by process name to end it. Both keep that process in
' webCoreProcess, whose presence decides which way Toggle goes, and report their steps through
' Status and StatusChanged. GetInvoices and UpdateInvoice open a fresh HttpClient per call against
' the configured server address and port, and block on the result.
Imports System.Diagnostics.Debug
Imports CommonAPI
Imports CommonAPI.Management
Imports CommonAPIGlobals
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Dynamic
Imports System.Windows.Forms

Public Class OwinManager : Implements IServiceManager
    Property ServiceName As String Implements IServiceManager.ServiceName
    Property ServicePath As String Implements IServiceManager.ServicePath
    Property ServiceExecutable As String Implements IServiceManager.ServiceExecutable
    ''' <summary>
    ''' Set when Toggle starts the host or Stop finds it, and cleared when either ends it; while it
    ''' is not Nothing, Toggle takes its stop branch.
    ''' </summary>
    Property webCoreProcess As Process = Nothing

    Public Sub New(ServicePath As String, ServiceExecutable As String, ServiceName As String)
        Me.ServiceExecutable = ServiceExecutable
        Me.ServicePath = ServicePath
        Me.ServiceName = ServiceName
    End Sub

    ''' <summary>
    ''' Forwards the command to the service named ServiceName only when its process is found
    ''' running; otherwise returns False without calling WindowsManager.
    ''' </summary>
    Friend Function SendCommand(cmd As CommonAPIGlobals.SDCInternalCommands) As Boolean Implements IServiceManager.SendCommand
        Dim wm As New CommonAPI.Management.WindowsManager
        If IsServiceRunning() Then
            SendCommand = wm.SendCustomCommand(ServiceName, cmd)
        Else
            Return False
        End If
    End Function

    Public Function GetInvoices() As List(Of ExpandoObject)
        Dim wc As New HttpClient
        wc.BaseAddress = New Uri(CStr(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance.ServerAddress, AppConfiguration.GetInstance.WebServicePort, "http")))
        Try
            ' Blocks on the task's Result; a failed request surfaces as an exception, which the
            ' empty catch absorbs, so the method then returns an empty list instead of throwing.
            Dim ret As String = wc.GetStringAsync("/api/v3/db").Result
            If ret Is Nothing = False Then
                Dim temp As List(Of ExpandoObject) = JsonConvert.DeserializeObject(Of List(Of ExpandoObject))(ret)
                For Each e As Object In temp
                    If e.status <> 4 Then
                    End If
                Next
                Return temp
            End If
        Catch ex As Exception

        Finally
            wc.Dispose()
        End Try
        Return New List(Of ExpandoObject)
    End Function

    Public Function UpdateInvoice(fileName As String, status As Integer) As Boolean
        Dim wc As New HttpClient
        wc.BaseAddress = New Uri(CStr(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance.ServerAddress, AppConfiguration.GetInstance.WebServicePort, "http")))
        Try
            ' The file name is escaped for the query string, the status number is appended as
            ' text, and no body is sent. For example, fileName "a b.xml" with status 4 gives
            ' /api/v3/db/update?fileName=a%20b.xml&status=4.
            Dim ret As String = wc.PostAsync("/api/v3/db/update?fileName=" & Uri.EscapeDataString(fileName) & "&status=" & status, Nothing).Result.Content.ReadAsStringAsync().Result
            If ret Is Nothing = False Then
                Dim temp As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(ret)
                ' True only when the response JSON has a status member equal to "ok"; a response
                ' without that member throws on the late-bound read, and the catch turns that into
                ' False.
                Return temp.status = "ok"
            End If
        Catch ex As Exception
            Return False
        Finally
            wc.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Any exception from the WindowsManager check counts as not running; unlike ServiceManager,
    ''' this leaves Status and StatusChanged untouched.
    ''' </summary>
    Public Function IsServiceRunning() As Boolean Implements IServiceManager.IsServiceRunning
        Dim wm As New CommonAPI.Management.WindowsManager
        Try
            If wm.IsProcessRunning(ServiceExecutable, ServicePath) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub [Stop]() Implements IServiceManager.Stop
        Try
            ' Looks the host up by process name, so it is found even when this instance did not
            ' start it; only the first match is kept and ended.
            Dim processes As Process() = Process.GetProcessesByName(WebCoreHost)
            If processes.Count > 0 Then
                webCoreProcess = processes(0)
                processes(0).CloseMainWindow()
                processes(0).Kill()
            End If
        Catch ex As Exception
            Debug.WriteLine("Cannot close " & WebCoreHost & ".exe. Reason: " & ex.Message)
        End Try
        ' Any failure here, such as a process that was killed above or ended by itself, only
        ' writes a debug line. Once a process was held, it is let go and StatusChanged(Stopping)
        ' is raised, and Status is never moved on to Stopped.
        If webCoreProcess IsNot Nothing Then
            Try
                Debug.WriteLine("Trying to stop Owin web service...")
                webCoreProcess.CloseMainWindow()
                webCoreProcess.Kill()

            Catch ex As Exception
                Debug.WriteLine("Cannot close " & WebCoreHost & ".exe. Reason: " & ex.Message)
            End Try
            Status = ServiceStatus.Stopping
            webCoreProcess = Nothing
            RaiseEvent StatusChanged(ServiceStatus.Stopping)
        End If
    End Sub

    Public Sub Pause() Implements IServiceManager.Pause
        Throw New NotImplementedException()
    End Sub

    Public Sub Start() Implements IServiceManager.Start
        Throw New NotImplementedException()
    End Sub
    Public Event StatusChanged(status As ServiceStatus) Implements IServiceManager.StatusChanged

    ''' <summary>
    ''' Relaunches elevated if needed, then checks that the host executable exists under
    ''' WebServicePath. With a held process it kills it and ends at Stopped; without one it requires
    ''' the web service port to be free, starts the executable and reports Running. Returns False
    ''' only for a failed path check or a busy port.
    ''' </summary>
    Public Function Toggle() As Boolean Implements IServiceManager.Toggle
        ServiceHelper.RelaunchIfNotAdmin()
        If String.IsNullOrEmpty(AppConfiguration.GetInstance.WebServicePath) Then
            NotificationsController.Notify("Path cannot be empty @ " & AppConfiguration.GetInstance.WebServicePath & "\" & WebCoreHost & ".exe", "Warning")
            Return False
        End If
        If IO.File.Exists(AppConfiguration.GetInstance.WebServicePath & "\" & WebCoreHost & ".exe") = False Then
            NotificationsController.Notify("App does not exist @ " & AppConfiguration.GetInstance.WebServicePath & "\" & WebCoreHost & ".exe", "Warning")
            Return False
        End If
        ' Only a process held in webCoreProcess is stopped here; a host that runs but is not held
        ' leads to the start branch, where the port check in IsAvailable decides.
        If webCoreProcess IsNot Nothing Then
            Try
                Debug.WriteLine("Trying to stop Owin web service...")
                webCoreProcess.Kill()

                Status = ServiceStatus.Stopping

                RaiseEvent StatusChanged(ServiceStatus.Stopping)

            Catch ex As Exception
                Debug.WriteLine("Failed trying to stop Owin web service...")
                Status = ServiceStatus.[Error]
                webCoreProcess = Nothing
                RaiseEvent StatusChanged(ServiceStatus.[Error])
            End Try
            webCoreProcess = Nothing
            Status = ServiceStatus.Stopped
            RaiseEvent StatusChanged(ServiceStatus.Stopped)
        Else
            If IsAvailable() = False Then
                Status = ServiceStatus.Unavailable
                RaiseEvent StatusChanged(ServiceStatus.Unavailable)
                Return False
            End If
            Debug.WriteLine("Trying to start Owin web service...")
            Status = ServiceStatus.Starting
            RaiseEvent StatusChanged(ServiceStatus.Starting)
            Dim processInfo As ProcessStartInfo = New ProcessStartInfo()
            processInfo.FileName = AppConfiguration.GetInstance.WebServicePath & "\" & WebCoreHost & ".exe"
            processInfo.CreateNoWindow = True
            If AppConfiguration.GetInstance.ServerAddress.StartsWith("http://localhost") Then
                processInfo.UseShellExecute = False
            Else
                processInfo.UseShellExecute = False
                processInfo.Verb = "runas"
            End If

            processInfo.WorkingDirectory = AppConfiguration.GetInstance.WebServicePath
            webCoreProcess = Process.Start(processInfo)
            ' Running is reported as soon as Process.Start returns, without waiting for the host
            ' to listen on its port.
            Status = ServiceStatus.Running
            RaiseEvent StatusChanged(ServiceStatus.Running)
            Debug.WriteLine("Owin web service started...")
        End If
        Return True
    End Function
    ''' <summary>
    ''' False when NetworkHelper reports the configured web service port as not available; the port
    ''' setting goes through CInt, so a non-numeric value throws here.
    ''' </summary>
    Public Function IsAvailable() As Boolean Implements IServiceManager.IsAvailable
        If NetworkHelper.IsPortAvailable(CInt(AppConfiguration.GetInstance.WebServicePort), True) = False Then
            Debug.WriteLine(AppConfiguration.GetInstance.WebServicePort & " is not available.")
            Return False
        End If
        Debug.WriteLine(AppConfiguration.GetInstance.WebServicePort & " is available.")
        Return True
    End Function

    Public Sub [Resume]() Implements IServiceManager.Resume
        Throw New NotImplementedException()
    End Sub

    Public Function Execute(methodName As String, ParamArray params() As Object) As Object Implements IServiceManager.Execute
        Throw New NotImplementedException()
    End Function

    Public Property Status As ServiceStatus Implements IServiceManager.Status
End Class
