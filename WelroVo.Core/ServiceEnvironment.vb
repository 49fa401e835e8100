''' <summary>
''' Keeps a process-wide registry of service definitions, reached through GetInstance, which creates
''' the shared object on first call and returns it afterwards. Services is a fixed list of two known
''' entries, searched by name or by type. Instances is a separate dictionary that AddService fills,
''' keyed by lower-cased name. GetService never reads Instances, and AddService never touches
''' Services.
''' </summary>
Public Class ServiceEnvironment

    Public Property Instances As New Generic.Dictionary(Of String, ServiceDefinition)

    Public Property Services As New Generic.List(Of ServiceDefinition) From {
        New ServiceDefinition With {.Executable = "WelroVoTray.exe", .Config = "WelroVoTray.exe.config", .Name = "FoxHound", .Type = ServiceType.WindowsService},
        New ServiceDefinition With {.Executable = "WebCoreHost.exe", .Config = "WebCoreHost.exe.config", .Name = "WelroVoOwin", .Type = ServiceType.OwinWebService}
    }

    Private Shared Property _environment As ServiceEnvironment

    Public Shared Function GetInstance() As ServiceEnvironment
        If _environment Is Nothing Then _environment = New ServiceEnvironment
        Return _environment
    End Function

    Public Function GetService(ByVal Name As String) As ServiceDefinition
        ' Names match case-insensitively through ToLower. The result is Nothing when nothing
        ' matches, and a Nothing Name throws NullReferenceException.
        Return Me.Services.FirstOrDefault(Function(s) s.Name.ToLower = Name.ToLower)
    End Function

    Public Function GetService(ByVal Type As ServiceType) As ServiceDefinition
        ' Returns the first match. IisWebService, Desktop and Other have no entry in Services, so
        ' they return Nothing.
        Return Me.Services.FirstOrDefault(Function(s) s.Type = Type)
    End Function

    Public Function AddService(Name As String, Path As String, Executable As String, Config As String, Type As ServiceType) As ServiceDefinition
        ' A name already present, ignoring case, keeps its first definition and the new arguments
        ' are discarded. For example, AddService("Tray", …) followed by AddService("TRAY", …)
        ' returns the first definition both times.
        If Not Me.Instances.ContainsKey(Name.ToLower) Then Me.Instances.Add(Name.ToLower, New ServiceDefinition With {.Name = Name, .Path = Path, .Executable = Executable, .Config = Config, .Type = Type})
        Return Me.Instances(Name.ToLower)
    End Function

    Public Interface IServiceDefinition
        Property Name As String
        Property Executable As String
        Property Path As String
        Property Type As ServiceType
        Property Config As String

    End Interface

    Public Class ServiceDefinition
        Implements IServiceDefinition

        Public Property Name As String Implements IServiceDefinition.Name
        Public Property Executable As String Implements IServiceDefinition.Executable
        Public Property Path As String Implements IServiceDefinition.Path
        Public Property Type As ServiceType Implements IServiceDefinition.Type
        Public Property Config As String Implements IServiceDefinition.Config
    End Class

    Public Enum ServiceType
        WindowsService = 0
        IisWebService = 1
        OwinWebService = 2
        Desktop = 3
        Other = 4
    End Enum
End Class
