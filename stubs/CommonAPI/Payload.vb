' Stand-in for the maker's CommonAPI package model: a payload names the applications, Windows
' services and IIS sites it installs. It is stored as data.json (Serialize).
Imports System.IO
Imports CommonAPI.Management
Imports Newtonsoft.Json

Namespace CommonAPI

    Public Class JaltavelPayload
        Public Property Name As String
        Public Property Client As String
        Public Property Author As String
        Public Property RemoteUrl As String
        Public Property Version As String
        Public Property ProjectPath As String
        Public Property Applications As New List(Of JaltavelApp)
        Public Property Services As New List(Of JaltavelService)
        Public Property Sites As New List(Of JaltavelSite)

        Private Function AllApplications() As IEnumerable(Of JaltavelApp)
            Return Applications.Concat(Services.SelectMany(Function(s) s.Applications)).Concat(Sites.SelectMany(Function(s) s.Applications))
        End Function

        Public Sub ForcePhysicalPath(path As String)
            For Each app In AllApplications()
                app.PhysicalPath = path
            Next
        End Sub

        Public Function Serialize() As String
            Return JsonConvert.SerializeObject(Me, Formatting.Indented)
        End Function

        ''' <summary>
        ''' Copies each application's Source folder into its PhysicalPath, then registers the
        ''' services and sites. The other flags are not used by this stand-in.
        ''' </summary>
        Public Sub Install(overwrite As Boolean, backup As Boolean, start As Boolean, silent As Boolean)
            For Each app In AllApplications().Where(Function(a) Directory.Exists(a.Source))
                For Each source In Directory.GetFiles(app.Source, "*", SearchOption.AllDirectories)
                    Dim target = Path.Combine(app.PhysicalPath, source.Substring(app.Source.Length).TrimStart("/"c, "\"c))
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    File.Copy(source, target, overwrite)
                Next
            Next
            For Each service In Services
                Dim app = service.Applications(0)
                WindowsManager.InstallService(service.Name, Path.Combine(app.PhysicalPath, app.Executable))
            Next
            For Each site In Sites
                WebManager.InstallSite(site)
            Next
        End Sub

        Public Sub Uninstall(removeFiles As Boolean)
            For Each service In Services
                WindowsManager.UninstallService(service.Name)
            Next
            For Each site In Sites
                WebManager.UninstallSite(site)
            Next
        End Sub
    End Class

    Public Class JaltavelApp
        Public Property Name As String
        Public Property Executable As String
        Public Property PhysicalPath As String
        Public Property Source As String
        Public Property Version As String
        ''' <summary>
        ''' The PayloadConfig file of this application, relative to the project path.
        ''' </summary>
        Public Property Config As String

        Public Function loadConfig(projectPath As String) As PayloadConfig
            Dim file = Path.Combine(If(projectPath, ""), Config)
            If Not IO.File.Exists(file) Then Return Nothing
            Return JsonConvert.DeserializeObject(Of PayloadConfig)(IO.File.ReadAllText(file))
        End Function
    End Class

    Public Class JaltavelDesktopApp
        Inherits JaltavelApp
    End Class

    Public Class JaltavelServiceApp
        Inherits JaltavelApp
    End Class

    Public Class JaltavelWebApp
        Inherits JaltavelApp
    End Class

    Public Class JaltavelService
        Public Property Name As String
        Public Property Applications As New List(Of JaltavelApp)
    End Class

    Public Class JaltavelSite
        Public Property Applications As New List(Of JaltavelApp)
    End Class

    ''' <summary>
    ''' The settings (Mappings) that an installation writes into the configuration file FileName.
    ''' </summary>
    Public Class PayloadConfig
        Public Property FileName As String
        Public Property Mappings As New List(Of PayloadConfigMap)

        Public Function Serialize() As String
            Return JsonConvert.SerializeObject(Me, Formatting.Indented)
        End Function
    End Class

    Public Class PayloadConfigMap
        Public Property Key As String
        Public Property Value As String
    End Class

End Namespace
