' Checks whether the current Windows identity belongs to the built-in Administrators role. If it
' does not, it starts a process through the shell with the "runas" verb, so Windows asks for
' elevation, and then ends the current process. RelaunchIfNotAdmin restarts the entry assembly
' itself, and LaunchAsAdmin starts a given executable from a given folder. Both use the
' RunningAsAdmin check, and both exit with code 0 whether or not the start succeeded.
Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Security.Principal
''' <summary>
''' Helper code for elevating process to run with admin
''' </summary>
Public Class ServiceHelper
    Public Shared Sub RelaunchIfNotAdmin()
        If (Not RunningAsAdmin) Then
            Console.WriteLine("Running as admin required!")
            Dim proc As ProcessStartInfo = New ProcessStartInfo()
            proc.UseShellExecute = True

            proc.WorkingDirectory = Environment.CurrentDirectory
            proc.FileName = System.Reflection.Assembly.GetEntryAssembly().CodeBase
            ' The "runas" verb only takes effect through the shell, which is why UseShellExecute
            ' is set to True above.
            proc.Verb = "runas"

            Try
                Process.Start(proc)
                Environment.Exit(0)
            Catch ex As Exception

                Console.WriteLine(
                    "This program must be run as an administrator! " & vbLf & vbLf &
                    ex.ToString())
                Environment.Exit(0)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' This does nothing when the process is already elevated, so the given executable is launched
    ''' only from a non-admin process.
    ''' </summary>
    Public Shared Sub LaunchAsAdmin(path As String, exe As String)
        If (Not RunningAsAdmin) Then
            Console.WriteLine("Running as admin required!")
            Dim proc As ProcessStartInfo = New ProcessStartInfo()
            proc.UseShellExecute = True

            proc.WorkingDirectory = path
            proc.FileName = exe
            proc.Verb = "runas"

            Try
                Process.Start(proc)
                Environment.Exit(0)
            Catch ex As Exception

                Console.WriteLine(
                    "This program must be run as an administrator! " & vbLf & vbLf &
                    ex.ToString())
                Environment.Exit(0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The principal is built from the current process token, so under a UAC-filtered token this
    ''' stays False until the process runs elevated.
    ''' </summary>
    Private Shared Function RunningAsAdmin() As Boolean
        Dim id As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As WindowsPrincipal = New WindowsPrincipal(id)

        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

End Class
