Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class AuditService
        ''' <summary>
        ''' This overload is for callers that hold a transaction. The transaction is dropped because
        ''' the item carries none; pass it to Audit instead.
        ''' </summary>
        Public Shared Function GetStandardAuditItem(ByVal category As AuditItem.AuditCategory, ByVal auditEvent As AuditItem.AuditEvent, ByVal title As String, ByVal detail As String,
                                                    ByVal entityID As Integer, ByVal transaction As Data.SqlClient.SqlTransaction) As AuditItem
            Return GetStandardAuditItem(category, auditEvent, title, detail, entityID)
        End Function
    End Class
End Namespace
