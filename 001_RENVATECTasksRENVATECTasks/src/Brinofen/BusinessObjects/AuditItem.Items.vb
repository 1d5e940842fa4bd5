Namespace Global.Brinofen.BusinessObjects
    ''' <summary>One audit record: when, what (category and event), its title and detail, the store.</summary>
    Partial Public Class AuditItem
        Public Property AuditDate As Date
        Public Property Category As AuditCategory
        Public Property [Event] As AuditEvent
        Public Property Title As String
        Public Property Detail As String
        Public Property EntityID As Integer
    End Class
End Namespace
