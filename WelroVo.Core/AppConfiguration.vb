' Provides one process-wide settings object whose members come into being when any name is
' assigned through late binding. Names match case-insensitively: one dictionary maps each
' lowercased name to the casing last used to set it, and that cased name keys the value store.
' Reading a name that was never set gives Nothing.
Imports System.Dynamic

Partial Public Class AppConfiguration

    Private Shared Property _instance As DynamicSettings

    ''' <summary>
    ''' The one settings object of the process, created on the first call. Settings are read and
    ''' written on it by name.
    ''' </summary>
    Public Shared Function GetInstance() As Object
        If _instance Is Nothing Then _instance = New DynamicSettings
        Return _instance
    End Function

    Public Class DynamicSettings

        Inherits DynamicObject


        Private Property settings As New Dictionary(Of String, Object)
        Private Property _settingsLower As New Dictionary(Of String, String)

        ''' <summary>
        ''' Unlike GetKey, this lookup is case-sensitive and matches only the casing last used to
        ''' set the key.
        ''' </summary>
        Public Function HasKey(key As String) As Boolean

            Return settings.ContainsKey(key)

        End Function

        Public Function GetKey(key As String) As Object

            If _settingsLower.ContainsKey(key.ToLower()) Then

                Return settings(_settingsLower(key.ToLower()))

            Else

                Return Nothing

            End If


        End Function

        Public Overrides Function TryConvert(binder As ConvertBinder, ByRef result As Object) As Boolean

            Return MyBase.TryConvert(binder, result)

        End Function


        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean

            If _settingsLower.ContainsKey(binder.Name.ToLower()) Then

                result = settings(_settingsLower(binder.Name.ToLower()))

                Return True

            Else

                ' Returning True makes a read of an unknown member yield Nothing instead of
                ' raising a binding error.
                result = Nothing

                Return True

            End If

        End Function

        Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean

            If _settingsLower.ContainsKey(binder.Name.ToLower()) = False Then

                _settingsLower.Add(binder.Name.ToLower(), binder.Name)
                Me.settings.Add(binder.Name, value)


                Return True

            Else

                ' The value moves to the newest casing: setting Port and then PORT leaves only
                ' "PORT" in settings, and "port" then maps to "PORT".
                settings.Remove(_settingsLower(binder.Name.ToLower()))
                settings(binder.Name) = value

                _settingsLower(binder.Name.ToLower()) = binder.Name

                Return True

            End If

        End Function


        Public Overrides Function GetDynamicMemberNames() As IEnumerable(Of String)

            Dim list As New List(Of String)

            list.AddRange(MyBase.GetDynamicMemberNames())

            ' Reflected property names are listed before the stored setting names.
            For Each v In Me.GetType().GetProperties()

                list.Add(v.Name)

            Next

            list.AddRange(settings.Keys)

            Return list

        End Function


    End Class

End Class
