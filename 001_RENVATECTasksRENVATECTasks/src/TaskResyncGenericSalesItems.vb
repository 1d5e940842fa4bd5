Imports Brinofen.BusinessObjects
Imports Brinofen.Services

' ********************************************************************************
' ** When a new version of RENVATEC is installed the generic sales items are to be resynchronised.
' ** This next step recalculates the costing for every occasion that the item has been used.
' ********************************************************************************

Public Class TaskResyncGenericSalesItems
    Inherits Task

#Region " Constructor "

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

#End Region

#Region " Methods "

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Return
            ' The success audit is written only if costing completes without an exception.
            SalesItemService.ProcessItemCosting()
            AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.Cost, AuditItem.AuditEvent.Update, "Success", "Costing has been Synchronized.", Nothing), Nothing), False, Nothing)
        Catch
            ' The failure is recorded with the error text and not rethrown, so the caller does
            ' not see it.
            AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.Cost, AuditItem.AuditEvent.Update, "Fail", Err.Description, Nothing), Nothing), False, Nothing)
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

#End Region

End Class
