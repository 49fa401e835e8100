' Prepares installation payloads under the application's src folder, then either uploads them to
' an update server or installs them locally. PackProjectOwin and PackProjectService each get a
' payload from WebHelper, write it as data.json into their own project folder, and set the shared
' GlobalConfiguration.ProjectPath to that folder. Each then zips and uploads the folder on a
' background thread. TransformConfiguration writes the same desktop payload, moves its
' applications under one desktop installation, rewrites each application's config mappings from
' AppConfiguration and installs. TransformServiceConfiguration writes a separate JSON settings
' file for the Windows service. The upload threads read GlobalConfiguration.ProjectPath when they
' run, not when they start, so they pack whatever path was set last.
Imports System.IO
Imports System.Threading
Imports CommonAPI
Imports CommonAPI.Helpers
Imports CommonAPI.Http
Imports CommonAPI.Management
Imports CommonAPI.Properties
Imports Newtonsoft.Json

Public Class BuildProjectLogic
    ''' <summary>
    ''' Returns as soon as the upload thread starts, so callers never see the upload's result or any
    ''' exception it throws.
    ''' </summary>
    Public Shared Sub PackProjectOwin()
        ' ClientId is cast directly to the client-code enum; the upload thread assigns the same
        ' value again before packing.
        GlobalConfiguration.ClientCode = CType(AppConfiguration.GetInstance.ClientId, RCLClients.ClientCodes)

        Dim helper As New WebHelper(WebHelper.ProjectType.DesktopInstallation, True)
        Dim rclOwin As CommonAPI.RclPayload = helper.RclPayload

        ' The folder is created first so the File.WriteAllText below does not throw
        ' DirectoryNotFoundException on a fresh install.
        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\") Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\")
        End If

        rclOwin.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "src\WelroVoOwin\"

        ' data.json is written only after both path updates, so the serialized payload reflects
        ' them.
        rclOwin.ForcePhysicalPath(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\")
        ' This shared path is the folder the upload thread zips.
        GlobalConfiguration.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\"
        File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\data.json",
                          rclOwin.Serialize)

        ' The upload runs off the calling thread, and nothing here catches its exceptions; in .NET
        ' an unhandled exception on any thread ends the process.
        Dim uploadThread As New Thread(Sub()


                                           Dim manager As New CloudManager
                                           manager.Authorize("YOUR_USERNAME", "YOUR_PASSWORD", 1)
                                           Dim fileManager As New CommonAPI.Management.FTPManager("filters.json")
                                           ' The server URLs are written into shared AppState on
                                           ' every upload, so later code that reads AppState sees
                                           ' these values.
                                           CommonAPI.GlobalConfiguration.AppState.serverURL = "https://test.updates.example/updater"
                                           CommonAPI.GlobalConfiguration.AppState.ftpServerUrl = "ftp://test.updates.example"

                                           ' Progress events from this upload are routed to
                                           ' ftpProgress.
                                           AddHandler fileManager.ProgressChanged, AddressOf ftpProgress
                                           GlobalConfiguration.ClientCode = CType(AppConfiguration.GetInstance.ClientId, RCLClients.ClientCodes)
                                           ' The remote name is built from the payload name; for
                                           ' example, a payload named Demo is uploaded as
                                           ' uploads\Demo.zip. The upload type is the enum member
                                           ' with value 0.
                                           Dim response = fileManager.PackAndUpload(CType(0, FTPManager.UploadType), GlobalConfiguration.ClientCode, GlobalConfiguration.ProjectPath, "uploads\" & rclOwin.Name & ".zip", "", "", "", AppConfiguration.GetInstance.UID)


                                       End Sub)
        ' A background thread does not keep the process alive, so an upload still running when the
        ' application exits is abandoned.
        uploadThread.IsBackground = True

        uploadThread.Start()

    End Sub

    ''' <summary>
    ''' Follows the same steps as PackProjectOwin for the Windows service payload, with three
    ''' differences. ClientCode is set only inside the thread. The payload's own ProjectPath is left
    ''' unchanged. The first application of the first service is given a fixed physical path.
    ''' </summary>
    Public Shared Sub PackProjectService()

        Dim helper As New WebHelper(WebHelper.ProjectType.WindowsServiceInstallation, True)
        Dim rclWindowsService As CommonAPI.RclPayload = helper.RclPayload

        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoTray\") Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoTray\")
        End If

        ' This is set before the thread starts so the thread packs the tray folder, unless another
        ' pack call changes it first.
        GlobalConfiguration.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoTray\"

        ' This requires at least one service holding at least one application, or the indexing
        ' throws. The element must be an RclApp, or CType throws InvalidCastException.
        CType(rclWindowsService.Services(0).Applications(0), CommonAPI.RclApp).PhysicalPath = "T:\LPFR\Service\"

        File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoTray\data.json",
                                                    rclWindowsService.Serialize)

        Dim uploadThread As New Thread(Sub()

                                           Dim manager As New CloudManager
                                           manager.Authorize("YOUR_USERNAME", "YOUR_PASSWORD", 1)
                                           Dim fileManager As New CommonAPI.Management.FTPManager("filters.json")
                                           CommonAPI.GlobalConfiguration.AppState.serverURL = "https://test.updates.example/updater"
                                           CommonAPI.GlobalConfiguration.AppState.ftpServerUrl = "ftp://test.updates.example"

                                           AddHandler fileManager.ProgressChanged, AddressOf ftpProgress
                                           GlobalConfiguration.ClientCode = CType(AppConfiguration.GetInstance.ClientId, RCLClients.ClientCodes)
                                           Dim response = fileManager.PackAndUpload(CType(0, FTPManager.UploadType), GlobalConfiguration.ClientCode, GlobalConfiguration.ProjectPath, "uploads\" & rclWindowsService.Name & ".zip", "", "", "", AppConfiguration.GetInstance.UID)

                                       End Sub)
        uploadThread.IsBackground = True

        uploadThread.Start()
    End Sub

    ''' <summary>
    ''' Builds the desktop payload as PackProjectOwin does, then rewrites every application's config
    ''' file with current settings and installs locally instead of uploading.
    ''' </summary>
    Public Shared Sub TransformConfiguration()
        Dim helper As New WebHelper(WebHelper.ProjectType.DesktopInstallation, True)
        Dim rclOwin As CommonAPI.RclPayload = helper.RclPayload

        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\") Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\")
        End If

        rclOwin.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "src\WelroVoOwin\"

        rclOwin.ForcePhysicalPath(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\")
        GlobalConfiguration.ProjectPath = AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\"
        File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\data.json",
                          rclOwin.Serialize)


        ' WindowsApps(0) refers to this new entry only when WindowsApps was empty before the Add;
        ' otherwise the applications are attached to the existing first entry.
        rclOwin.WindowsApps.Add(New RclDesktopInstallation)
        rclOwin.WindowsApps(0).Applications = rclOwin.Applications
        ' Applications is reset after the move, so the loop below works only through
        ' WindowsApps(0).
        rclOwin.Applications = New List(Of RclApp)

        rclOwin.loadConfigMaps()

        For Each app As RclApp In rclOwin.WindowsApps(0).Applications

            ' A Nothing result makes the loop build and save a default config before the mapping
            ' pass.
            Dim installedConfig As PayloadConfig = app.loadConfig(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\")


            If installedConfig Is Nothing Then
                installedConfig = New PayloadConfig
                installedConfig.FileName = CommonAPIGlobals.WebCoreHost & ".exe.config"
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "PAC", AppConfiguration.GetInstance.PAC))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "PIN", AppConfiguration.GetInstance.PIN))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "UID", AppConfiguration.GetInstance.UID))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "Manufacturer", AppConfiguration.GetInstance.Manufacturer))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "Model", AppConfiguration.GetInstance.Model))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "SerialNumber", AppConfiguration.GetInstance.SerialNumber))


                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "BaseAddress", "http://localhost:" & AppConfiguration.GetInstance.WebServicePort))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "SmartCardClass", AppConfiguration.GetInstance.SmartCardClass))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "Debugging", CStr(AppConfiguration.GetInstance.Debugging)))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "DisableTokenRequests", CStr(AppConfiguration.GetInstance.DisableTokenRequests)))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "APDU_PIN", AppConfiguration.GetInstance.APDU_PIN))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "APDU_CertificatePath", AppConfiguration.GetInstance.APDU_CertificatePath))
                installedConfig.Mappings.Add(New PayloadConfigMap("appsettings", "APDU_PublicKeyPath", AppConfiguration.GetInstance.APDU_PublicKeyPath))

                installedConfig.UpdatedAt = Now
                ' The default config is saved under app.Config, while its FileName is set
                ' separately to the host's .exe.config name.
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\" & app.Config, CStr(installedConfig.Serialize))
            End If

            If Not installedConfig Is Nothing Then
                For Each config As PayloadConfigMap In installedConfig.Mappings

                    ' Keys are matched case-insensitively through ToLower. Keys not listed here
                    ' keep the values they had on disk.
                    Select Case config.Key.ToLower
                        Case "pac"
                            config.Value = AppConfiguration.GetInstance.PAC
                        Case "pin"
                            config.Value = AppConfiguration.GetInstance.PIN
                        Case "uid"
                            config.Value = AppConfiguration.GetInstance.UID
                        Case "manufacturer"
                            config.Value = AppConfiguration.GetInstance.Manufacturer
                        Case "model"
                            config.Value = AppConfiguration.GetInstance.Model
                        Case "serialnumber"
                            config.Value = AppConfiguration.GetInstance.SerialNumber
                        Case "baseaddress"
                            config.Value = AppConfiguration.GetInstance.ServerAddress & ":" & AppConfiguration.GetInstance.WebServicePort & "/"
                        Case "smartcardclass"
                            config.Value = AppConfiguration.GetInstance.SmartCardClass
                        Case "disabletokenrequests"
                            config.Value = CStr(AppConfiguration.GetInstance.DisableTokenRequests)
                        Case "apdu_pin"
                            ' When no smart card class is configured, the three APDU values are
                            ' blanked, even if the file on disk held values for them.
                            If Not String.IsNullOrEmpty(AppConfiguration.GetInstance.SmartCardClass) Then
                                config.Value = AppConfiguration.GetInstance.APDU_PIN
                            Else
                                config.Value = ""
                            End If

                        Case "apdu_publickeypath"
                            If Not String.IsNullOrEmpty(AppConfiguration.GetInstance.SmartCardClass) Then
                                config.Value = AppConfiguration.GetInstance.APDU_PublicKeyPath
                            Else
                                config.Value = ""
                            End If

                        Case "apdu_certificatepath"
                            If Not String.IsNullOrEmpty(AppConfiguration.GetInstance.SmartCardClass) Then
                                config.Value = AppConfiguration.GetInstance.APDU_CertificatePath
                            Else
                                config.Value = ""
                            End If

                        Case "debugging"
                            If Not String.IsNullOrEmpty(CStr(AppConfiguration.GetInstance.Debugging)) Then
                                config.Value = CStr(AppConfiguration.GetInstance.Debugging)
                            Else
                                config.Value = ""
                            End If

                        Case Else

                    End Select
                Next


                ' Every config, loaded or new, is written back to app.Config in the project folder
                ' after mapping, replacing the earlier file.
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\src\WelroVoOwin\" & app.Config, CStr(installedConfig.Serialize))
            End If
        Next

        ' Install runs once, after every application's config file has been written.
        rclOwin.Install(False, False, True, False)
    End Sub

    ''' <summary>
    ''' Writes appconfig.json into WinServicePath, replacing any existing file. WriteAllText throws
    ''' if that folder does not exist.
    ''' </summary>
    Public Shared Sub TransformServiceConfiguration()
        ' Because the ExpandoObject is typed as Object, the member assignments below are
        ' late-bound. Json.NET writes each member as a JSON property in the order assigned, and
        ' Version is always written as an empty string.
        Dim config As Object = New System.Dynamic.ExpandoObject
        config.Version = ""
        config.HostServerAddress = AppConfiguration.GetInstance.ServerAddress
        config.HostServerPort = AppConfiguration.GetInstance.ServerPort
        config.WelroVoPort = AppConfiguration.GetInstance.WebServicePort
        config.WelroVoAddress = AppConfiguration.GetInstance.ServerAddress
        config.WelroVoPath = AppConfiguration.GetInstance.WebServicePath
        config.Debugging = AppConfiguration.GetInstance.Debugging
        config.CloudService = AppConfiguration.GetInstance.CloudService
        Dim json As String = JsonConvert.SerializeObject(config, Newtonsoft.Json.Formatting.Indented)
        File.WriteAllText(AppConfiguration.GetInstance.WinServicePath & "\appconfig.json", json)
        CommonAPI.Debugger.Log("Successfully updated Windows service configuration...")
    End Sub

    ''' <summary>
    ''' Both pack methods attach this as the ProgressChanged handler for their upload.
    ''' </summary>
    Public Shared Sub ftpProgress(ByVal current As IProgressCounter)


    End Sub


End Class
