' Stand-in for the maker's CommonAPI library: globals, logging, JSON and configuration, with
' only the members that the built files call.
Imports Newtonsoft.Json

Public NotInheritable Class CommonAPIGlobals
    ''' <summary>
    ''' The self-hosted web service program's name, WebCoreHost.exe without its extension.
    ''' </summary>
    Public Const WebCoreHost As String = "WebCoreHost"

    ''' <summary>
    ''' Custom commands for the product's services; the built files only pass them on.
    ''' </summary>
    Public Enum SDCInternalCommands
        None = 0
    End Enum
End Class

Namespace CommonAPI

    Public NotInheritable Class Debugger
        Public Shared Sub Log(message As String, Optional args As Object() = Nothing)
            Trace.WriteLine(If(args Is Nothing, message, String.Format(message, args)))
        End Sub
    End Class

    Public NotInheritable Class GlobalConfiguration
        Public Shared Property ProjectPath As String
        Public Shared Property AppState As New ApplicationState
    End Class

    Public Class ApplicationState
        ''' <summary>
        ''' Where CloudManager downloads packages from: a folder or a URL.
        ''' </summary>
        Public Property serverURL As String
    End Class

    Namespace Helpers
        Public NotInheritable Class JSONHelper
            Public Shared Function Deserialize(Of T)(str As String) As T
                Return JsonConvert.DeserializeObject(Of T)(str)
            End Function
        End Class
    End Namespace

End Namespace
