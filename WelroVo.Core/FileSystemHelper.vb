' Creates folders under the application directory, grants the current Windows user full control of
' them, and shows folder-picker dialogs. CreateLocalFolders resolves each name against
' BaseDirectory and passes it to GrantAccess, which creates the folder if needed and then adds the
' access rule. Both GetFolder overloads return the chosen path, or an empty string when the dialog
' is not confirmed.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Public Class FileSystemHelper

    ''' <summary>
    ''' A rooted entry in folderList replaces BaseDirectory entirely, because Path.Combine returns
    ''' the second path when it is absolute.
    ''' </summary>
    Public Shared Sub CreateLocalFolders(ByVal folderList As List(Of String))

        For Each folder As String In folderList
            GrantAccess(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder))
        Next
    End Sub

    Public Shared Sub GrantAccess(ByVal file As String)
        Dim dirExists As Boolean = Directory.Exists([file])
        If Not dirExists Then
            Dim folder As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory([file])
            Console.WriteLine("The Folder is created Sucessfully")
        Else
            Console.WriteLine("The Folder already exists")
        End If

        Dim dInfo As New System.IO.DirectoryInfo([file])
        Dim dSecurity As System.Security.AccessControl.DirectorySecurity = dInfo.GetAccessControl()
        ' The rule is inherited by subfolders and files. NoPropagateInherit limits that
        ' inheritance to the folder's direct children.
        dSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(System.Security.Principal.WindowsIdentity.GetCurrent().User,
                                                                         System.Security.AccessControl.FileSystemRights.FullControl,
                                                                         System.Security.AccessControl.InheritanceFlags.ContainerInherit Or System.Security.AccessControl.InheritanceFlags.ObjectInherit,
                                                                         System.Security.AccessControl.PropagationFlags.NoPropagateInherit,
                                                                         System.Security.AccessControl.AccessControlType.Allow))
        ' SetAccessControl throws UnauthorizedAccessException if the process lacks the right to
        ' change the folder's ACL.
        dInfo.SetAccessControl(dSecurity)
    End Sub

    Public Shared Function GetFolder(Optional InitialPath As String = "") As String
        Using dlg As New FolderBrowserDialog()
            dlg.SelectedPath = InitialPath


            ' SendWait sends the keys to whichever window is active and waits for them to be
            ' processed, all before ShowDialog opens.
            SendKeys.SendWait("{TAB}{TAB}{RIGHT}")
            If dlg.ShowDialog() = DialogResult.OK Then
                Return dlg.SelectedPath
            End If
        End Using

        Return ""
    End Function


    'This code produces the folder browser in a working state with Windows 10
    Public Shared Function GetFolder(owner As IntPtr, Optional InitialPath As String = "") As Object
        Dim win32Window As NativeWindow = NativeWindow.FromHandle(owner)

        Dim browserDialog As New FolderBrowserDialog With {
            .Description = "Choose your save files path."
        }


        ' A missing or empty InitialPath falls back to the roaming AppData folder.
        If Directory.Exists(InitialPath) Then
            browserDialog.SelectedPath = InitialPath
        Else
            browserDialog.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        End If

        ' The helper runs on a thread-pool task so it can act while ShowDialog blocks the calling
        ' thread.
        Task.Run(
                    Sub()
                        Win32Dialog.FolderBrowserDialog_EnsureVisible(browserDialog, owner)
                    End Sub)


        If browserDialog.ShowDialog(win32Window) = DialogResult.OK Then Return browserDialog.SelectedPath Else Return ""

    End Function
End Class
