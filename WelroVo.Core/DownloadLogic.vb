' Loads a packaged project and installs it from the "files\extracted" folder under the application
' base directory, as an IIS web application, a self-hosted web app or a Windows service. The
' constructor, Sync (a cloud download) or SyncLocal (a package already on disk) fills the shared
' currentPayload; every install method then reads that same shared payload. So a payload must be
' loaded before any install call. Each installer points the payload at the extracted folder and
' patches application config mappings. It then installs the first application of the relevant
' collection and creates working folders under the target path.
Imports CommonAPI
Imports CommonAPI.FileSystem
Imports CommonAPI.Helpers
Imports CommonAPI.Management

Public Class DownloadLogic
    Public Shared Property files As New List(Of CommonAPI.CloudFile)
    Public Shared Property file As CloudFile
    ''' <summary>
    ''' Types 0 and 2 take a fresh payload from WebHelper for desktop and Windows service
    ''' installation. Types 1 and 3, and any other value, leave currentPayload as it was. Because
    ''' currentPayload is Shared, constructing a new instance replaces the payload every other
    ''' instance sees.
    ''' </summary>
    Public Sub New(projectType As Integer, cl As List(Of CloudFile))
        Select Case projectType
            Case 0
                currentPayload = New WebHelper(WebHelper.ProjectType.DesktopInstallation, False).JaltavelPayload
            Case 1

            Case 2
                currentPayload = New WebHelper(WebHelper.ProjectType.WindowsServiceInstallation, False).JaltavelPayload
            Case 3

        End Select
    End Sub
    ''' <summary>
    ''' Raised by both Sync and SyncLocal with OK or Error. Handlers should read the loaded payload
    ''' from currentPayload.
    ''' </summary>
    Public Event DownloadComplete(status As CloudManager.CloudTransactionStatus, e As CommonAPI.CloudFile)
    ''' <summary>
    ''' Forwarded unchanged from the cloud manager; the total size and percentage may be Nothing.
    ''' </summary>
    Public Event DownloadProgress(ByVal totalFileSize As Long?, ByVal totalBytesDownloaded As Long, ByVal progressPercentage As Double?)
    ''' <summary>
    ''' Both handlers are attached before SyncProjectEx is called, so no completion or progress
    ''' report from that call is missed. The lambdas capture the local cm, which the completion
    ''' handler clears after use.
    ''' </summary>
    Public Sub Sync(project As CloudFile)
        Dim cm As New CloudManager
        AddHandler cm.downloadFileComplete, Sub(status As CloudManager.CloudTransactionStatus, e As CommonAPI.CloudFile)
                                                ' DownloadComplete is raised for every outcome: OK
                                                ' once the package is loaded, Error when the download
                                                ' failed, brought no file or the file is no valid
                                                ' package. The event carries the project passed to
                                                ' Sync, not the file object reported by the cloud
                                                ' manager.
                                                Dim result = CloudManager.CloudTransactionStatus.Error
                                                If status = CloudManager.CloudTransactionStatus.OK Then
                                                    If e IsNot Nothing Then
                                                        Dim filePath = Utilities.GetDownloadPath(e)
                                                        currentPayload = ExtractAndLoad(filePath)
                                                        If currentPayload IsNot Nothing Then result = CloudManager.CloudTransactionStatus.OK
                                                    End If
                                                End If
                                                ' The client is disposed for every status before
                                                ' DownloadComplete is raised, so the manager is no
                                                ' longer usable inside event handlers.
                                                cm.Client.Dispose()
                                                cm = Nothing
                                                RaiseEvent DownloadComplete(result, project)
                                            End Sub
        AddHandler cm.OnDownloadProgress, Sub(totalFileSize As Long?, totalBytesDownloaded As Long, progressPercentage As Double?)
                                              RaiseEvent DownloadProgress(totalFileSize, totalBytesDownloaded, progressPercentage)
                                          End Sub
        ' Results arrive only through the two handlers above; Sync itself returns nothing.
        cm.SyncProjectEx(project)
    End Sub

    ''' <summary>
    ''' Unlike Sync, the download path is appended to the base directory here, so it is treated as
    ''' relative to it. The event is raised before the payload is returned, and the payload is
    ''' Nothing when the file is missing or invalid.
    ''' </summary>
    Public Function SyncLocal(project As CloudFile) As JaltavelPayload
        Dim filePath = AppDomain.CurrentDomain.BaseDirectory & Utilities.GetDownloadPath(project)
        currentPayload = ExtractAndLoad(filePath)
        RaiseEvent DownloadComplete(If(currentPayload Is Nothing, CloudManager.CloudTransactionStatus.Error, CloudManager.CloudTransactionStatus.OK), project)
        Return currentPayload
    End Function

    ''' <summary>
    ''' Written by the constructor, Sync and SyncLocal, and read by every install and transform
    ''' method. The install methods use it without a Nothing check, so one of those loads must
    ''' succeed first.
    ''' </summary>
    Public Shared Property currentPayload As JaltavelPayload
    ''' <summary>
    ''' Returns the validated payload, or Nothing when the file does not exist or validation yields
    ''' nothing. The install methods later use the same extracted folder as the project path.
    ''' </summary>
    Public Function ExtractAndLoad(file As String) As JaltavelPayload
        Dim fs As New FileServices
        ' The folder is emptied before the file check, so a missing file still leaves the
        ' extracted folder empty. It is the one under the base directory that the installers use.
        fs.deleteAllFilesAndSubfolders(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted")
        If IO.File.Exists(file) Then
            Dim payload = Compression.ExtractAndValidateProject(file, Nothing, False, False)
            If payload IsNot Nothing Then
                Return payload
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Order matters: the target folder exists before installing, and configs are patched before
    ''' the payload paths are redirected and the application installed.
    ''' </summary>
    Public Sub Install()
        If IO.Directory.Exists(AppConfiguration.GetInstance.WebServicePath) = False Then
            IO.Directory.CreateDirectory(AppConfiguration.GetInstance.WebServicePath)
        End If
        TransformWebAppConfiguration()
        currentPayload.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted"
        currentPayload.ForcePhysicalPath(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted")
        GlobalConfiguration.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\"
        ' Any earlier installation is removed first. A failure, such as nothing being installed
        ' yet, is only logged, so installation continues.
        Try
            currentPayload.Uninstall(False)
        Catch ex As Exception
            Debugger.Log(ex.Message)
        End Try
        ' Only the first application of the first site is redirected: its files come from
        ' data\WelroVo in the extracted folder and go to WebServicePath.
        currentPayload.Sites.Item(0).Applications.Item(0).Source = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\data\WelroVo"
        currentPayload.Sites.Item(0).Applications.Item(0).PhysicalPath = AppConfiguration.GetInstance.WebServicePath
        currentPayload.Install(True, False, False, False)
        ' The Audit, Invoices and Logs folders are created after installing; the existence checks
        ' let the method run again over an existing install.
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Audit")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Audit"))
        End If
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Invoices")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Invoices"))
        End If
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Logs")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Logs"))
        End If
        ' Each of the three working folders is passed to FolderPermission for the IIS_IUSRS group.
        FileServices.FolderPermission("IIS_IUSRS", System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Invoices"))
        FileServices.FolderPermission("IIS_IUSRS", System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Audit"))
        FileServices.FolderPermission("IIS_IUSRS", System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Logs"))

    End Sub
    ''' <summary>
    ''' Uses the payload's top-level Applications instead of Sites and does not uninstall first. The
    ''' project path is set before the config transform, so loadConfig reads from the extracted
    ''' folder. It ends by seeding the database, which relies on the Invoices folder created just
    ''' before.
    ''' </summary>
    Public Shared Sub InstallSelfHostedApp()
        If IO.Directory.Exists(AppConfiguration.GetInstance.WebServicePath) = False Then
            IO.Directory.CreateDirectory(AppConfiguration.GetInstance.WebServicePath)
        End If
        currentPayload.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted"
        currentPayload.ForcePhysicalPath(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted")
        GlobalConfiguration.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\"
        TransformWebCoreAppConfiguration()
        currentPayload.Applications.Item(0).Source = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\data\WebCoreHost"
        currentPayload.Applications.Item(0).PhysicalPath = AppConfiguration.GetInstance.WebServicePath
        currentPayload.Install(True, False, False, False)
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Audit")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Audit"))
        End If
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Invoices")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Invoices"))
        End If
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Logs")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Logs"))
        End If
        ' Commands is created only for the self-hosted app, in addition to the three shared
        ' working folders.
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Commands")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WebServicePath, "Commands"))
        End If
        CreateDatabase()

    End Sub

    ''' <summary>
    ''' Errors are logged and swallowed, so callers cannot tell whether the uninstall succeeded.
    ''' </summary>
    Public Shared Sub UninstallWindowsService()
        Try
            currentPayload.Uninstall(False)
        Catch ex As Exception
            Debugger.Log(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Targets WinServicePath and the first application of the first service. The payload is
    ''' serialized to data\data.json only after its paths are redirected, so the file holds the
    ''' final source and target paths.
    ''' </summary>
    Public Shared Sub InstallWindowsService()
        If IO.Directory.Exists(AppConfiguration.GetInstance.WinServicePath) = False Then
            IO.Directory.CreateDirectory(AppConfiguration.GetInstance.WinServicePath)
        End If
        GlobalConfiguration.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted"
        currentPayload.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted"
        currentPayload.ForcePhysicalPath(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted")
        ' This second assignment, with a trailing backslash, is the value that stays in effect.
        GlobalConfiguration.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\"
        currentPayload.Services.Item(0).Applications.Item(0).Source = AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\data\JALTAVEL WelroVo Tray"
        currentPayload.Services.Item(0).Applications.Item(0).PhysicalPath = AppConfiguration.GetInstance.WinServicePath
        Dim jsonData = currentPayload.Serialize
        IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\data\data.json", jsonData)
        Dim winMan = New WindowsManager
        Try
            Debugger.Log("Trying to uninstall service..")
            ' The old service is uninstalled only when the manager reports the first application's
            ' name as installed. Errors from the check or the uninstall are logged and
            ' installation continues.
            If winMan.CheckIsInstalled(currentPayload.Services.Item(0).Applications.Item(0).Name) = True Then
                currentPayload.Uninstall(False)
            End If

        Catch ex As Exception
            Debugger.Log("Cannot uninstall service. Reason: " & ex.Message)
        End Try
        currentPayload.Install(True, False, False, False)
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WinServicePath, "Audit")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WinServicePath, "Audit"))
        End If
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WinServicePath, "Invoices")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WinServicePath, "Invoices"))
        End If
        If IO.Directory.Exists(System.IO.Path.Combine(AppConfiguration.GetInstance.WinServicePath, "Logs")) = False Then
            IO.Directory.CreateDirectory(System.IO.Path.Combine(AppConfiguration.GetInstance.WinServicePath, "Logs"))
        End If
    End Sub
    ''' <summary>
    ''' There are four cases: no source database does nothing, and a missing target is copied. An
    ''' existing non-empty target is kept, so installed data survives reinstalls, while an empty
    ''' target is replaced.
    ''' </summary>
    Public Shared Sub CreateDatabase()
        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\JaltavelData.db") Then
            If Not IO.File.Exists(AppConfiguration.GetInstance.WebServicePath & "\Invoices\JaltavelData.db") Then
                IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "\src\JaltavelData.db", AppConfiguration.GetInstance.WebServicePath & "\Invoices\JaltavelData.db")
            Else

                Dim fi As New System.IO.FileInfo(AppConfiguration.GetInstance.WebServicePath & "\Invoices\JaltavelData.db")
                ' A zero-length file is treated as broken and replaced. If the delete succeeds and
                ' the copy then fails, no database is left, and the error reaches the caller.
                If fi.Length = 0 Then
                    ''The db file is broken so try to move a backup from src folder
                    IO.File.Delete(AppConfiguration.GetInstance.WebServicePath & "\Invoices\JaltavelData.db")
                    ' File.Copy is called without overwrite, so the empty file must be deleted
                    ' first or the copy would throw.
                    IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "\src\JaltavelData.db", AppConfiguration.GetInstance.WebServicePath & "\Invoices\JaltavelData.db")
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Every application in every site with a config name gets its config loaded relative to
    ''' ProjectPath. Its mappings are set by key, and the result is written back to
    ''' ProjectPath\Config. Applications without a config name, or whose config does not load, are
    ''' skipped.
    ''' </summary>
    Public Function TransformWebAppConfiguration() As PayloadConfig
        If currentPayload Is Nothing Then Return Nothing
        If currentPayload.Sites Is Nothing Then Return Nothing
        For Each s In currentPayload.Sites
            For Each app In s.Applications
                If Not String.IsNullOrEmpty(app.Config) Then
                    Dim cfg = app.loadConfig(currentPayload.ProjectPath)
                    If Not cfg Is Nothing Then
                        For Each map In cfg.Mappings
                            ' PIN receives the configured PIN, and both PAC and UID receive the
                            ' configured UID. Manufacturer, Model and SerialNumber get fixed
                            ' values, and other keys are left untouched. For example, a mapping
                            ' with Key "PAC" ends up holding the same value as one with Key "UID".
                            If map.Key = "PIN" Then
                                map.Value = AppConfiguration.GetInstance.PIN
                            ElseIf map.Key = "PAC" Then
                                map.Value = AppConfiguration.GetInstance.UID
                            ElseIf map.Key = "Manufacturer" Then
                                map.Value = "JALTAVEL"
                            ElseIf map.Key = "UID" Then
                                map.Value = AppConfiguration.GetInstance.UID
                            ElseIf map.Key = "Model" Then
                                map.Value = "WelroVo"
                            ElseIf map.Key = "SerialNumber" Then
                                map.Value = "18-001-0001"
                            End If
                        Next
                        ' Any write error surfaces as a new Exception with a fixed message, and
                        ' callers do not receive the original exception.
                        Try
                            IO.File.WriteAllText(currentPayload.ProjectPath & "\" & app.Config, cfg.Serialize)
                        Catch ex As Exception
                            Throw New Exception("Error while writing config to file")
                        End Try

                    End If
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Shared counterpart for the self-hosted app, walking the payload's top-level Applications.
    ''' Every application gets WebCoreHost.exe as its executable, even one without a config.
    ''' </summary>
    Public Shared Sub TransformWebCoreAppConfiguration()
        If currentPayload Is Nothing Then Return
        If currentPayload.Applications Is Nothing Then Return
        For Each app In currentPayload.Applications
            app.Executable = "WebCoreHost.exe"
            If Not String.IsNullOrEmpty(app.Config) Then
                Dim cfg = app.loadConfig(currentPayload.ProjectPath)
                If Not cfg Is Nothing Then
                    ' The config is renamed after the host executable, but the file is still
                    ' written to the path from app.Config below.
                    cfg.FileName = CommonAPIGlobals.WebCoreHost & ".exe.config"
                    For Each map In cfg.Mappings
                        ' Uses the same key-to-value mapping as the web variant: PIN from PIN, and
                        ' PAC and UID from UID. The remaining three keys get fixed values.
                        If map.Key = "PIN" Then
                            map.Value = AppConfiguration.GetInstance.PIN
                        ElseIf map.Key = "PAC" Then
                            map.Value = AppConfiguration.GetInstance.UID
                        ElseIf map.Key = "Manufacturer" Then
                            map.Value = "JALTAVEL"
                        ElseIf map.Key = "UID" Then
                            map.Value = AppConfiguration.GetInstance.UID
                        ElseIf map.Key = "Model" Then
                            map.Value = "WelroVo"
                        ElseIf map.Key = "SerialNumber" Then
                            map.Value = "18-001-0001"
                        End If
                    Next
                    ' Write errors are rethrown with a fixed message, as in the web variant.
                    Try
                        IO.File.WriteAllText(currentPayload.ProjectPath & "\" & app.Config, cfg.Serialize)
                    Catch ex As Exception
                        Throw New Exception("Error while writing config to file")
                    End Try

                End If
            End If
        Next


    End Sub
End Class
