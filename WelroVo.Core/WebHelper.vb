' Builds a deployment payload for one of three installation kinds and provides blocking HTTP GET
' helpers that return response text or JSON deserialized into a type. The constructor reads the
' shared source paths, so WelroVoOwinSourcePath or FoxHoundSourcePath must be assigned before a
' desktop or service instance is created. Each HTTP helper creates its own HttpClient, waits on
' the request synchronously, disposes the client, and yields Nothing or the type's default value
' when the request or parsing fails.
Imports System.Dynamic
Imports System.Net.Http

Public Class WebHelper
    Public Property JaltavelPayload As New CommonAPI.JaltavelPayload
    Public Shared Property WelroVoSourcePath As String = ""
    Public Shared Property WelroVoOwinSourcePath As String = ""
    Public Shared Property FoxHoundSourcePath As String = ""


    Public enum ProjectType
        WindowsServiceInstallation
        WebServiceInstallation
        DesktopInstallation
    End enum

    ''' <summary>
    ''' Exactly one branch runs for each of the three kinds; it appends a single entry to one of the
    ''' payload's collections, fills that entry through index 0, and gives the payload the same
    ''' version string as the entry.
    ''' </summary>
    Public Sub New(ProjectType As ProjectType, Optional useExecutableVersions As Boolean = false)
        If ProjectType = ProjectType.DesktopInstallation Then
            Dim _foBinaryVersion As String = "1.0.0.0"
            If useExecutableVersions = True Then
                Try
                    Dim _foBin = System.Diagnostics.FileVersionInfo.GetVersionInfo(WelroVoOwinSourcePath)
                    _foBinaryVersion = _foBin.FileVersion.ToString

                Catch ex As Exception

                End Try
            End If
            JaltavelPayload.Name = CommonAPIGlobals.WebCoreHost
            JaltavelPayload.Client = "1"
            JaltavelPayload.Author = "Northbridge Systems"
            JaltavelPayload.RemoteUrl = "http://www.northbridge.example"
            JaltavelPayload.Applications.Add(New CommonAPI.JaltavelDesktopApp)
            JaltavelPayload.Applications(0).Name = CommonAPIGlobals.WebCoreHost
            JaltavelPayload.Applications(0).Executable = IO.Path.GetFileName(WelroVoOwinSourcePath)
            JaltavelPayload.Applications(0).PhysicalPath = AppConfiguration.GetInstance.WebServicePath
            ' Source is the folder holding the Owin binary, so C:\build\bin\host.exe gives
            ' C:\build\bin, or an empty string when the file does not exist.
            If IO.File.Exists(WelroVoOwinSourcePath) Then
                JaltavelPayload.Applications(0).Source = IO.Path.GetDirectoryName(WelroVoOwinSourcePath)
            Else
                JaltavelPayload.Applications(0).Source = ""
            End If

            JaltavelPayload.Applications(0).Version = _foBinaryVersion
            JaltavelPayload.Applications(0).Config = "WelroVo_Owin.config"
            JaltavelPayload.Version = _foBinaryVersion

        ElseIf ProjectType = ProjectType.WindowsServiceInstallation Then
            Dim appBinaryVersion As String = "1.0.0.0"
            If useExecutableVersions = True Then
                Try
                    Dim appBin = System.Diagnostics.FileVersionInfo.GetVersionInfo(FoxHoundSourcePath)
                    appBinaryVersion = appBin.FileVersion.ToString
                Catch ex As Exception

                End Try
            End If
            JaltavelPayload.Name = "WelroVoTray"
            JaltavelPayload.Client = "1"
            JaltavelPayload.Author = "Northbridge Systems"
            JaltavelPayload.RemoteUrl = "http://www.northbridge.example"
            JaltavelPayload.Services.Add(New CommonAPI.JaltavelService)
            JaltavelPayload.Services(0).Name = "Northbridge WelroVo Tray"
            JaltavelPayload.Services(0).Applications.Add(New CommonAPI.JaltavelServiceApp)
            JaltavelPayload.Services(0).Applications(0).Name = "Northbridge WelroVo Tray"
            JaltavelPayload.Services(0).Applications(0).PhysicalPath = AppConfiguration.GetInstance.WinServicePath
            JaltavelPayload.Services(0).Applications(0).Source = IO.Path.GetDirectoryName(FoxHoundSourcePath)
            JaltavelPayload.Services(0).Applications(0).Version = appBinaryVersion
            JaltavelPayload.Services(0).Applications(0).Executable = "WelroVoTray.exe"
            JaltavelPayload.Services(0).Applications(0).Config = "WelroVoTray.config"
            JaltavelPayload.Version = appBinaryVersion

        ElseIf ProjectType = ProjectType.WebServiceInstallation Then
            ' No file is read in this branch, so the web payload always carries version 1.0.0.0.
            Dim webBinaryVersion As String = "1.0.0.0"
            JaltavelPayload.Name = "WelroVo"
            JaltavelPayload.Client = "1"
            JaltavelPayload.Author = "Northbridge Systems"
            JaltavelPayload.RemoteUrl = "http://www.northbridge.example"
            JaltavelPayload.Sites.Add(New CommonAPI.JaltavelSite)
            JaltavelPayload.Sites(0).Applications.Add(New CommonAPI.JaltavelWebApp())
            JaltavelPayload.Sites(0).Applications(0).Name = "WelroVo"
            JaltavelPayload.Sites(0).Applications(0).PhysicalPath = "c:\inetpub\wwwroot\WelroVo\"
            ' Source is the files\extracted folder under the running application's base directory,
            ' unlike the other kinds, which take their source from the shared paths.
            JaltavelPayload.Sites(0).Applications(0).Source = System.AppDomain.CurrentDomain.BaseDirectory & "\files\extracted"
            JaltavelPayload.Sites(0).Applications(0).Version = webBinaryVersion
            JaltavelPayload.Sites(0).Applications(0).Config = "WelroVo.config"
            JaltavelPayload.Version = webBinaryVersion

        End If

    End Sub
    Public Function Send(ByVal host As String, ByVal endpoint As String, ByVal data As String) As String

        Dim httpClient As New HttpClient()
        httpClient.BaseAddress = New Uri(host)
        Try
            ' .Result blocks the calling thread; a non-success status or network error throws,
            ' lands in the Catch, and the function then returns Nothing.
            Dim httpResponse As String = httpClient.GetStringAsync(endpoint).Result
            If httpResponse IsNot Nothing Then
                ' The parsed object is not kept, but a body that is not valid JSON throws here, so
                ' only parseable responses are returned as text.
                Dim obj = CommonAPI.Helpers.JSONHelper.Deserialize(Of ExpandoObject)(httpResponse)
                Return httpResponse
            Else
                Return Nothing
            End If
        Catch ex As Exception

        Finally
            ' Finally runs on both Return paths and after a caught exception, so the client is
            ' disposed every time.
            httpClient.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the body deserialized as T; on an HTTP or parse failure nothing is assigned and the
    ''' caller gets T's default, which is Nothing for reference types.
    ''' </summary>
    Public Function Send(Of T)(ByVal host As String, ByVal endpoint As String, ByVal data As String) As T

        Dim httpClient As New HttpClient()
        httpClient.BaseAddress = New Uri(host)
        Try
            Dim httpResponse As String = httpClient.GetStringAsync(endpoint).Result
            If httpResponse IsNot Nothing Then
                Try
                    Dim obj = CommonAPI.Helpers.JSONHelper.Deserialize(Of T)(httpResponse)
                    ' Assigning to the function name sets the return value without leaving, so
                    ' execution still reaches the Dispose below.
                    Send = obj
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try
        httpClient.Dispose()
    End Function

    Public Function GetString(ByVal host As String, ByVal endpoint As String, ByVal data As String) As String

        Dim httpClient As New HttpClient()
        httpClient.BaseAddress = New Uri(host)
        ' Every request from this client carries a Basic Authorization header: the literal
        ' user:password text is encoded with the system default code page and then converted to
        ' Base64.
        httpClient.DefaultRequestHeaders.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.Default.GetBytes("USERNAME:PASSWORD")))
        Try
            Dim httpResponse As String = httpClient.GetStringAsync(endpoint).Result
            If httpResponse IsNot Nothing Then
                Try
                    GetString = httpResponse
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try
        httpClient.Dispose()
    End Function
    ''' <summary>
    ''' Combines GetString's authenticated request with Send(Of T)'s deserialization; a failure at
    ''' either stage leaves T's default as the result.
    ''' </summary>
    Public Function [Get](Of T)(ByVal host As String, ByVal endpoint As String, DATA As String) As T

        Dim httpClient As New HttpClient()
        httpClient.BaseAddress = New Uri(host)
        httpClient.DefaultRequestHeaders.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.Default.GetBytes("USERNAME:PASSWORD")))
        Try
            Dim httpResponse As String = httpClient.GetStringAsync(endpoint).Result
            If httpResponse IsNot Nothing Then
                Try
                    Dim obj = CommonAPI.Helpers.JSONHelper.Deserialize(Of T)(httpResponse)
                    [Get] = obj
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try
        httpClient.Dispose()
    End Function
End Class
