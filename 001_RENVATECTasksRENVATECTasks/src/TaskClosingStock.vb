Imports Brinofen.BusinessObjects
Imports Brinofen.Services

' ********************************************************************************
' ** This Class is used to Generate CLosing Stock.
' ********************************************************************************

Public Class TaskClosingStock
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

            ' Generate Closing Stock
            GenerateClosingStock()

            ' Create Audit for the action
            AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.POSImport, AuditItem.AuditEvent.Generate, "Success", "Closing Stock Table Generated.", Nothing), Nothing), False, Nothing)
        Catch
            ' Create Audit for the action
            AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.POSImport, AuditItem.AuditEvent.GenerateFail, "Fail", Err.Description, Nothing), Nothing), False, Nothing)
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' The period is in weeks. Zero or negative periods skip generation entirely. Each store's
    ''' range ends at today's local date.
    ''' </summary>
    Private Sub GenerateClosingStock()
        Dim weeks As Long = CustomisationService.GetCustomisation(MxCustomisation.CustomisationFunction.ClosingStockCalculationPeriod, 0, Nothing)
        If weeks > 0 Then
            Dim storelist As SimpleEntityList = EntityService.SimpleListByEntityTypeID(EntityType.Store)
            ' An exception for one store stops the remaining stores, and the Catch in
            ' ProcessTask audits the failure.
            For Each entityUnit In storelist
                ClosingStockService.GenerateClosingStockForDateRange(entityUnit.EntityID, Date.Now.Date.AddDays(-weeks * 7), Date.Now.Date)
            Next
        End If
    End Sub

#End Region

End Class
