''' <summary>
''' Holds AuditPackage, a container of three string properties with no behavior.
''' </summary>
Public Module TaxCore

    Public Class AuditPackage
        Public Property key As String
        Public Property iv As String
        Public Property payload As String
    End Class

End Module
