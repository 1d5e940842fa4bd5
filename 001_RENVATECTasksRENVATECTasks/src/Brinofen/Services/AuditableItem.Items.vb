Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>An audit item with the transaction it is to be written in (or Nothing).</summary>
    Partial Public Class AuditableItem
        Public Sub New(ByVal item As AuditItem, Optional ByVal transaction As SqlTransaction = Nothing)
            Me.Item = item
            Me.Transaction = transaction
        End Sub

        Public ReadOnly Property Item As AuditItem
        Public ReadOnly Property Transaction As SqlTransaction
    End Class
End Namespace
