' For every online store, reads the SortByInDays configuration for that store. When it is above
' zero, the travel path sort is updated for each of the store's locations using that day count.
' LastRunTime is set only after all stores finish without an exception. ShowProgress turns labour
' processing progress into status messages and passes this task's cancellation back through the
' progress argument.
Imports Brinofen.BusinessObjects
Imports Brinofen.Services

Public Class TaskSortInventoryItemImportItems
    Inherits Task

#Region " Constructor "

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

#End Region

#Region " Methods "

    Public Overrides Sub ProcessTask()
        Try
            ' On this early return the Finally block leaves the task in Err.
            If Not SetTaskRunning() Then Return

            SetStatusMsg("Starting...")

            Dim myProgressNotifier As New ProgressNotifier(Of Labour.ProcessingProgress)
            AddHandler myProgressNotifier.Progressed, AddressOf Me.ShowProgress

            ' Get the Entity list from data
            Dim sel As SimpleEntityList = EntityService.ListByOnlineEntityTypeID(EntityType.Store)
            For Each entityUnit In sel
                ' get the number of days input in configuration for each entity and sort the TravelPath number by the days specified.
                Dim sortByDays As Byte = ConfigurationService.GetConfigurationInteger(ConfigurationEnum.SortByInDays, entityUnit.EntityID)
                If sortByDays > 0 Then
                    Dim entLocLst As EntityLocationList = EntityLocationService.ListByEntity(entityUnit.EntityID)
                    For Each entLocUnit In entLocLst
                        EntityLocationItemService.UpdateTravelPathSort(entityUnit.EntityID, entLocUnit.EntityLocationID, sortByDays)
                    Next
                End If
            Next
            ' This is reached only when every store was processed, so a failed run leaves the
            ' previous LastRunTime in place.
            LastRunTime = Date.Now
        Catch
            ' The rethrow keeps the original exception and stack. The Finally status check still
            ' runs before it leaves the method.
            Throw
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub ShowProgress(ByVal sender As Object, ByVal e As Labour.ProcessingProgress)
        Dim msg As String = String.Format("Current Entity: {0}, Last Entity: {1}, Shifts/Sec: {2:0.0}, Total Processed: {3}", e.CurrentEntityId, e.LastEntityIdProcessed, e.ShiftsPerSecond, e.NumberShiftsProcessed)
        SetStatusMsg(msg)
        ' Cancellation is copied into e only once, when it has not already been requested. The
        ' status then gets a "Cancelled - " prefix.
        If Not e.Cancel AndAlso Me.Cancelled Then
            e.Cancel = Me.Cancelled
            SetStatusMsg("Cancelled - " & msg)
        End If
    End Sub

#End Region

End Class
