' Runs an end-of-day inventory adjustment. After SetTaskRunning claims the task,
' EntityItemService.ClearBOMProduction supplies a table of entity/item pairs, and each pair is
' adjusted in its own database transaction. A failure on one pair is logged and rolled back, and
' the loop then moves on to the next pair. The Finally block marks the task completed unless its
' status is Err.
Imports Brinofen.Polling
Imports Brinofen.Services
Imports Brinofen.BusinessObjects
Imports Brinofen.Polling.POSixml
Imports Brinofen.Common.Data
Imports System.Data.SqlClient

Imports System.Threading
Imports RENVATEC.Utilities
Imports RENVATEC.Generic

Public Class TaskEndOfDayInventory
    Inherits Task

#Region "Declarations/Constructor"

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

#Region "Methods"

    Public Overrides Sub ProcessTask()

        Try

            If SetTaskRunning() = False Then
                Exit Sub
            End If

            GenerateEODVariance()

        Finally

            ' Set the task as completed.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub GenerateEODVariance()

        Dim ds As DataSet
        ' Only the first table is read. Its rows must carry EntityID and ItemID columns.
        ds = EntityItemService.ClearBOMProduction

        For Each drRow As DataRow In ds.Tables(0).Rows
            ' Now() is evaluated per row, so each item gets its own transaction date rather than
            ' one shared run time.
            EODProcess(MxDataUtility.LongValue(drRow("EntityID"), 0), MxDataUtility.LongValue(drRow("ItemID"), 0), Now())

        Next

    End Sub
    Private Function EODProcess(ByVal entityID As Long, ByVal itemID As Long, ByVal transactionDate As Date) As Boolean

        Dim transaction As SqlTransaction
        ' RepeatableRead keeps rows read during the adjustment from being changed by other
        ' sessions until commit or rollback.
        transaction = DataHelper.BeginTransaction("", IsolationLevel.RepeatableRead)

        Dim result As Boolean = False
        Try

            Dim invItem As RegularInventoryItem
            invItem = New RegularInventoryItem(entityID, itemID, transactionDate, Nothing)
            invItem.UpdateInventory_EODAdjust(transaction)
            DataHelper.CommitTransaction(transaction)
            result = True
            ' The message is sent only after the commit has succeeded and result is already True.
            invItem.SendInventoryMessage()

        Catch ex As Exception
            ' Errors are logged here, and the caller ignores the returned result.
            Log(String.Format("Error: EOD adjustment of entity {0} item {1} failed: {2}", entityID, itemID, ex))
            DataHelper.RollbackTransaction(transaction)
        End Try

        ' True means the adjustment committed. GenerateEODVariance does not look at this value.
        Return result

    End Function

#End Region

End Class
