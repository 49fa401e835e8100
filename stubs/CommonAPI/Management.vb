' Plain stand-ins for Windows' service control manager (WindowsManager) and for IIS (WebManager):
' they know the services and sites that a payload's Install registered in this process. The
' process checks are real: a program is matched by its path and executable on its command line
' (under Mono a managed program's command line is "mono program.exe").
Imports System.IO

Namespace CommonAPI.Management

    Public Class WindowsManager
        Private Shared ReadOnly services As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Shared Sub InstallService(name As String, executablePath As String)
            services(name) = executablePath
        End Sub

        Friend Shared Sub UninstallService(name As String)
            services.Remove(name)
        End Sub

        Private Shared Function ServiceExecutable(name As String) As String
            If Not services.ContainsKey(name) Then Throw New InvalidOperationException("Service " & name & " was not found.")
            Return services(name)
        End Function

        Public Function CheckIsInstalled(name As String) As Boolean
            Return services.ContainsKey(name)
        End Function

        ''' <summary>
        ''' Returns once the service's program runs, as Windows does once the service starts.
        ''' </summary>
        Public Sub StartService(name As String)
            Dim exe = ServiceExecutable(name)
            Process.Start(New ProcessStartInfo(exe) With {.UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(exe)})
            Threading.SpinWait.SpinUntil(Function() FindProcesses(exe).Count > 0, 5000)
        End Sub

        Public Sub StopService(name As String)
            Kill(FindProcesses(ServiceExecutable(name)))
        End Sub

        ''' <summary>
        ''' Windows hands the command to the service; here it only reaches a service that runs.
        ''' </summary>
        Public Function SendCustomCommand(name As String, command As Integer) As Boolean
            Return FindProcesses(ServiceExecutable(name)).Count > 0
        End Function

        Private Shared Function FindProcesses(executablePath As String) As List(Of Process)
            Dim wanted = Path.GetFullPath(executablePath)
            Dim found As New List(Of Process)
            For Each p In Process.GetProcesses()
                Try
                    Dim args = File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0))
                    If args.Take(2).Any(Function(a) a <> "" AndAlso Path.GetFullPath(a) = wanted) Then found.Add(p)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                End Try
            Next
            Return found
        End Function

        Public Function IsProcessRunning(executable As String, folder As String) As Boolean
            Return FindProcesses(Path.Combine(folder, executable)).Count > 0
        End Function

        Public Function KillProcess(executable As String, folder As String) As Boolean
            Return Kill(FindProcesses(Path.Combine(folder, executable)))
        End Function

        Private Shared Function Kill(found As List(Of Process)) As Boolean
            For Each p In found
                p.Kill()
                p.WaitForExit()
            Next
            Return found.Count > 0
        End Function
    End Class

    Public Class WebManager
        Private Shared ReadOnly sites As New Dictionary(Of String, JaltavelSite)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly states As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' A site goes by the names of its applications; a new one is Stopped.
        ''' </summary>
        Friend Shared Sub InstallSite(site As JaltavelSite)
            For Each app In site.Applications
                sites(app.Name) = site
                states(app.Name) = "Stopped"
            Next
        End Sub

        Friend Shared Sub UninstallSite(site As JaltavelSite)
            For Each app In site.Applications
                sites.Remove(app.Name)
                states.Remove(app.Name)
            Next
        End Sub

        Public Function doesSiteExists(name As String) As Boolean
            Return sites.ContainsKey(name)
        End Function

        Public Function GetSite(name As String) As JaltavelSite
            Return sites(name)
        End Function

        Public Function GetSiteState(name As String) As String
            Return states(name)
        End Function

        Public Sub StartSite(name As String)
            states(name) = "Started"
        End Sub

        Public Sub StopSite(name As String)
            states(name) = "Stopped"
        End Sub
    End Class

End Namespace
