Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates
Imports WelroVo.Web
Imports FontStyle = System.Drawing.FontStyle

Public Class AppConfiguration

    Public Class DynamicSettings : Inherits Dynamic.DynamicObject

        Private Property settings As New Generic.Dictionary(Of String, Object)()
        ''' <summary>
        ''' Maps each lowercased name to the spelling used as the key in settings, so lookups ignore
        ''' letter case.
        ''' </summary>
        Private Property _settingsLower As New Generic.Dictionary(Of String, String)()

        Public Overrides Function TryConvert(binder As Dynamic.ConvertBinder, ByRef result As Object) As Boolean
            Return MyBase.TryConvert(binder, result)
        End Function
        Public Overrides Function TryGetMember(binder As Dynamic.GetMemberBinder, ByRef result As Object) As Boolean

            ' ToLower uses the current culture, so the lowercased key can depend on the thread's
            ' culture.
            If _settingsLower.ContainsKey(binder.Name.ToLower()) Then
                Dim value = _settingsLower(binder.Name.ToLower())
                result = settings(_settingsLower(binder.Name.ToLower()))
                Return True
            Else
                result = Nothing
                ' An unknown name still returns True with Nothing, so reading a missing setting
                ' yields an empty value instead of a binder exception.
                Return True
            End If

        End Function
        Public Overrides Function TrySetMember(ByVal binder As Dynamic.SetMemberBinder, ByVal value As Object) As Boolean
            If Not _settingsLower.ContainsKey(binder.Name.ToLower()) Then
                _settingsLower.Add(binder.Name.ToLower(), binder.Name)
                settings.Add(binder.Name, value)
                Return True
            Else
                settings(binder.Name) = value
                _settingsLower(binder.Name.ToLower()) = binder.Name
                Return True
            End If
        End Function
        Public Overrides Function GetDynamicMemberNames() As Generic.IEnumerable(Of String)
            Dim results As New Generic.List(Of String)
            results.AddRange(MyBase.GetDynamicMemberNames)
            ' GetProperties returns only public properties, so the private dictionaries are not
            ' listed.
            Dim props = Me.GetType.GetProperties()
            For Each p In props
                results.Add(p.Name)
            Next
            results.AddRange(settings.Keys)
            Return results
        End Function

    End Class

End Class
