' Passes a generic JSON deserialization call straight to CommonAPI.Helpers.JSONHelper.Deserialize.
Imports Newtonsoft.Json

Public Class JSONHelper
    Public Shared Function Deserialize(Of t)(str As String) As t
        Return CommonAPI.Helpers.JSONHelper.Deserialize(Of t)(str)
    End Function
End Class
