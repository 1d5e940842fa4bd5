Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class AuditService
        ''' <summary>An audit item of now. The last argument is not read here.</summary>
        Public Shared Function GetStandardAuditItem(ByVal category As AuditItem.AuditCategory, ByVal auditEvent As AuditItem.AuditEvent, ByVal title As String, ByVal detail As String, Optional ByVal entityID As Integer = 0, Optional ByVal context As Object = Nothing) As AuditItem
            Return New AuditItem With {.AuditDate = Date.Now, .Category = category, .Event = auditEvent, .Title = title, .Detail = detail, .EntityID = entityID}
        End Function

        ''' <summary>
        ''' Writes the item to the audit log (tbAuditLog: Category, Title, Message = detail,
        ''' Source = event, Value1 = store), in the given transaction or the item's. Every caller
        ''' passes False as the flag; nothing here reads it.
        ''' </summary>
        Public Shared Sub Audit(ByVal item As AuditableItem, Optional ByVal flag As Boolean = False, Optional ByVal transaction As SqlTransaction = Nothing)
            Dim a = item.Item
            ServicesDb.Execute("qryRENVATECAuditLog_Insert", If(transaction, item.Transaction), "@AuditDate", a.AuditDate, "@Category", a.Category.ToString(),
                            "@Title", a.Title, "@Message", a.Detail, "@Value1", a.EntityID, "@Value2", 0, "@Source", a.Event.ToString(),
                            "@UserName", "System", "@Application", "Server Manager")
        End Sub
    End Class
End Namespace
