' Lists entity items whose cost has changed and updates each item's entity sales item with its
' inventory unit cost, then its recipe items. Each row's changed flag is then reset with 0. Status
' is reported every 100 rows and at the end. Cancellation stops after the current row. An
' exception ends the pass and is reported through the status and the error log.
Imports System.Data.SqlClient
Imports Brinofen.Xml.Transformations
Imports RENVATEC.Generic
Imports RENVATEC.Generic.RENVATECGeneric
Imports Brinofen.Data
Imports RENVATEC.Utilities


Public Class TaskResyncSalesItems
    Inherits Task

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Exit Sub

            Call FindUpdatedAndResync()
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Public Sub FindUpdatedAndResync()
        Try
            Dim strError As String = String.Empty
            Dim ds As DataSet
            If Not RENVATECGeneric_ListAll(RENVATECGeneric_BuildQueryString("qryRENVATECEntityItem_ListAllCostChanged"), "tbEntityItem", ds, strError, False) Then Exit Sub

            If IsNothing(ds.Tables) OrElse ds.Tables.Count = 0 Then Exit Sub
            Dim totalCount As Long = ds.Tables(0).Rows.Count
            Dim counter As Long = 0

            For Each dr As DataRow In ds.Tables(0).Rows
                counter = counter + 1
                ' For 250 rows, status appears at rows 100 and 200, followed by the final message.
                If counter Mod 100 = 0 Then
                    Me.SetStatusMsg(String.Format("Updating entity sales items - {0} of {1}", counter, totalCount))
                End If
                Dim entityId As String = RENVATECMiscFunctions.EvalNull(dr("EntityID"))
                Dim itemId As String = RENVATECMiscFunctions.EvalNull(dr("ItemID"))
                Dim avgCost As String = RENVATECMiscFunctions.EvalNull(dr("InventoryUnitCost"))

                RENVATECAccounting.UpdateEntitySalesItem(entityId, itemId, avgCost)
                RENVATECAccounting.UpdateEntityRecipeItems(entityId, itemId)

                ' The flag is reset only after both updates, so a row whose update throws keeps
                ' its flag and is listed again on the next run.
                RENVATECGeneric_Execute(RENVATECGeneric_BuildQueryString("qryRENVATECEntityItem_UpdateCostChanged", entityId, itemId, 0), strError)

                If Me.Cancelled Then
                    Exit For
                End If

            Next

            ' After a cancel, the counter shows how many rows were handled, for example "37 of
            ' 250".
            Me.SetStatusMsg(String.Format("Completed - {0} of {1} entity sales items updated", counter, totalCount))

        Catch ex As Exception
            Me.SetStatusMsg(String.Format("Error - {0}", ex.Message))
            RENVATEC.Utilities.MxLogger.LogError(RENVATEC.Utilities.MxLogger.LogCategory.DataIntegrity, RENVATEC.Utilities.MxLogger.EventId.Database, 0, "Error in FindUpdatedAndResync", Nothing, "Exception: {0}", New Object() {ex.ToString()})
        End Try
    End Sub

End Class
