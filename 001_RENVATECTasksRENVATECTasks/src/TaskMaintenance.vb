''' <summary>
''' Runs two optional database maintenance jobs as one task: closing weeks older than a set age,
''' then purging polled data of closed weeks. Each job is switched on by a Boolean field and
''' configured by text fields. ProcessTask marks the task running, runs PerformMaintenanceTasks, and
''' completes the task in Finally unless its status is Err. Each job converts its text settings to
''' integers and raises them to a minimum. It then runs a stored query and writes an audit entry
''' only when error text is left over.
''' </summary>
Public Class TaskMaintenance
    Inherits Task

#Region "Public Variables"
    Public chkAutoCloseWeeks As Boolean
    ''' <summary>
    ''' Text week count, converted to Integer in AutoCloseWeeks; a non-numeric value raises an error
    ''' that is audited rather than thrown to the caller.
    ''' </summary>
    Public txtAutoCloseWeeksAgo As String
    Public chkAutoDeletePolledData As Boolean
    Public txtDeletePolledDataWeeksAgo As String
    ''' <summary>
    ''' Record cap passed unchanged to the delete query; unlike the week count it has no minimum.
    ''' </summary>
    Public txtDeletePolledData_MaxRecords As String
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    ''' <summary>
    ''' SetTaskCompleted is in the Finally block. It is skipped when SetTaskRunning returns False
    ''' and the sub exits early, leaving the task in Err.
    ''' </summary>
    Public Overrides Sub ProcessTask()
        Try
            If SetTaskRunning() = False Then Exit Sub
            PerformMaintenanceTasks()
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub PerformMaintenanceTasks()
        If chkAutoCloseWeeks = True Then
            AutoCloseWeeks(txtAutoCloseWeeksAgo)
        End If
        ' Weeks are closed before the purge, whose status message says it removes polled data of
        ' closed weeks, so one run can close weeks and then purge them.
        CheckForCancel()
        If chkAutoDeletePolledData = True Then
            AutoDeletePolledData(txtDeletePolledDataWeeksAgo, txtDeletePolledData_MaxRecords)
        End If
    End Sub

    Private Sub AutoCloseWeeks(ByVal NumWeeks As String)
        Dim iNumWeeks As Integer
        Dim lworkError As String = String.Empty

        Try
            ' Implicit String-to-Integer conversion; text such as "abc" throws, leaving iNumWeeks
            ' at 0 for the audit entry.
            iNumWeeks = NumWeeks
            ' Floors the age at 6 weeks: "3" becomes 6, "10" stays 10.
            If iNumWeeks < 6 Then iNumWeeks = 6
            SetStatusMsg("Closing weeks older than " & iNumWeeks.ToString & " weeks ago")
            If RENVATEC.Generic.RENVATECGeneric.RENVATECGeneric_Execute("Execute qryRENVATECSystem_AutoCloseWeeks " & iNumWeeks.ToString & ", 'Server Manager'", lworkError) = True Then
                ' A True result clears any error text, so only a failed call or an exception
                ' reaches the audit below.
                lworkError = String.Empty
            End If
        Catch ex As Exception
            lworkError = ex.Message
        Finally
            If lworkError <> String.Empty Then
                RENVATEC.Generic.RENVATECMiscFunctions.SetAuditEntry(Now, "System Maintenance", "Auto Close Week", "Error trying to Auto Close Weeks (" & NumWeeks & ") - " & lworkError, iNumWeeks, 0, "cls_RENVATEC_TaskMaintenance", "AutoCloseWeeks")
            End If
        End Try
    End Sub

    Private Sub AutoDeletePolledData(ByVal NumWeeks As String, ByVal MaxRecords As String)
        ' Starts at 2 so the audit entry still shows the minimum if converting NumWeeks throws.
        Dim iNumWeeks As Integer = 2
        Dim iMaxRecords As Integer
        Dim lworkError As String = String.Empty
        Dim lworkDS As DataSet
        Dim iRecords As Integer

        Try
            iNumWeeks = NumWeeks
            iMaxRecords = MaxRecords
            ' Floors the age at 2 weeks: "1" becomes 2.
            If iNumWeeks < 2 Then iNumWeeks = 2
            SetStatusMsg("Purging closed week polled data older than " & iNumWeeks.ToString & " weeks - Max " & iMaxRecords.ToString("#,##0") & " records")
            If RENVATEC.Generic.RENVATECGeneric.RENVATECGeneric_ListAll("Execute qryRENVATECSystem_DeletePolledData " & iNumWeeks.ToString & ", " & iMaxRecords.ToString & ", 'Server Manager'", "tbPolledData", lworkDS, lworkError, 300) = True Then
                lworkError = String.Empty
                ' Reads the count from the first returned row; an empty result throws here and is
                ' audited through the Catch.
                iRecords = lworkDS.Tables("tbPolledData").Rows(0).Item("RowCount")
            End If
        Catch ex As Exception
            lworkError = ex.Message
        Finally
            If lworkError <> String.Empty Then
                RENVATEC.Generic.RENVATECMiscFunctions.SetAuditEntry(Now, "System Maintenance", "Auto Delete Polled Data", "Error trying to Auto Delete Polled Data (" & NumWeeks & ", " & iMaxRecords.ToString("#,##0") & ") - " & lworkError, iNumWeeks, iMaxRecords, "cls_RENVATEC_TaskMaintenance", "AutoDeletePolledData")
            End If
        End Try
    End Sub

End Class
