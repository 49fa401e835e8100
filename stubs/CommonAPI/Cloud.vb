' Stand-in for the maker's cloud server client: packages are downloaded from the folder or URL
' in GlobalConfiguration.AppState.serverURL, then unpacked and validated.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports Newtonsoft.Json

Namespace CommonAPI

    Public Class CloudFile
        ''' <summary>
        ''' The package's file name on the server.
        ''' </summary>
        Public Property Name As String
    End Class

    Public Class CloudManager
        Public Enum CloudTransactionStatus
            OK
            [Error]
        End Enum

        Public Event downloadFileComplete(status As CloudTransactionStatus, e As CloudFile)
        Public Event OnDownloadProgress(totalFileSize As Long?, totalBytesDownloaded As Long, progressPercentage As Double?)

        Public Property Client As New WebClient

        ''' <summary>
        ''' Starts downloading the project's package to Utilities.GetDownloadPath and returns at
        ''' once; the events follow.
        ''' </summary>
        Public Sub SyncProjectEx(project As CloudFile)
            Dim target = Utilities.GetDownloadPath(project)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            AddHandler Client.DownloadProgressChanged, Sub(s, e) RaiseEvent OnDownloadProgress(e.TotalBytesToReceive, e.BytesReceived, e.ProgressPercentage)
            AddHandler Client.DownloadFileCompleted, Sub(s, e) RaiseEvent downloadFileComplete(If(e.Error Is Nothing, CloudTransactionStatus.OK, CloudTransactionStatus.Error), project)
            Dim server = New Uri(GlobalConfiguration.AppState.serverURL.TrimEnd("/"c) & "/")
            Client.DownloadFileAsync(New Uri(server, project.Name), target)
        End Sub
    End Class

    Public NotInheritable Class Utilities
        ''' <summary>
        ''' Relative to the current folder, which is the program's own when it runs from there.
        ''' </summary>
        Public Shared Function GetDownloadPath(file As CloudFile) As String
            Return Path.Combine("files", "downloads", file.Name)
        End Function
    End Class

    Public NotInheritable Class Compression
        ''' <summary>
        ''' Unzips the package into files\extracted under the program's folder, where the installers
        ''' look, and loads its data.json; Nothing when the file is no zip or holds no payload.
        ''' Password and flags are not used by this stand-in.
        ''' </summary>
        Public Shared Function ExtractAndValidateProject(file As String, password As String, overwrite As Boolean, removeArchive As Boolean) As JaltavelPayload
            Dim target = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "files", "extracted")
            Try
                ZipFile.ExtractToDirectory(file, target)
                Return JsonConvert.DeserializeObject(Of JaltavelPayload)(IO.File.ReadAllText(Path.Combine(target, "data.json")))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class

    Namespace FileSystem
        Public Class FileServices
            Public Sub deleteAllFilesAndSubfolders(folder As String)
                ' Mono maps a path's backslashes only once it is rooted.
                folder = Path.GetFullPath(folder)
                If Not Directory.Exists(folder) Then Return
                For Each f In Directory.GetFiles(folder)
                    IO.File.Delete(f)
                Next
                For Each d In Directory.GetDirectories(folder)
                    Directory.Delete(d, True)
                Next
            End Sub

            ''' <summary>
            ''' Plain stand-in: granting a Windows group rights on a folder is a Windows ACL; here
            ''' it only requires the folder to exist.
            ''' </summary>
            Public Shared Sub FolderPermission(group As String, folder As String)
                If Not Directory.Exists(folder) Then Throw New DirectoryNotFoundException(folder)
            End Sub
        End Class
    End Namespace

End Namespace
