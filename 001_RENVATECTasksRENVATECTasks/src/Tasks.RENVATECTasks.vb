' Runs lease and contract action-date notification processing and brackets it with audit-log
' entries. The LeaseManager and ContractManager flags, set before ProcessTask runs, choose which
' managers run. UseAutoNotification is passed through to both managers. The ID given to the
' begin-processing audit entry is then used to query the error count, which is written into the
' end-processing entry.
Imports Mx.Services
Imports Brinofen.Common
Imports RENVATEC.Generic

Public Class TaskActionDates
	Inherits Task

#Region "Declarations/Constructor"
	Public LeaseManager As Boolean
	Public ContractManager As Boolean
	Public UseAutoNotification As Boolean
	Public AutoNotifySchedule As Boolean
	''' <summary>
	''' Holds the error count read at the end of the most recent ProcessTask run.
	''' </summary>
	Public ErrorCount As Long = 0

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

	Public Overrides Sub ProcessTask()
		Dim ID As String
		Try
			' Set the task as running
			If SetTaskRunning() = False Then Exit Sub

			SetStatusMsg("Action processing")

			' ID is passed to the audit call and later used to look up this run's error count, so
			' both calls must see the same variable.
			NotificationAuditLog_InsertWithID("Action", "0", "", "", "0", "", "", "1", _
			 "Begin Processing", ID)

			ProcessActionData()

			'get error count
			ErrorCount = GetErrorCountForActionDateProcessing(ID)

			NotificationAuditLog_Insert("Action", "0", "", "", "0", "", "", "1", _
			 "End Processing (Error Count: " & Trim(ErrorCount.ToString) & ")")

		Finally

			' Set the thread as completed.
			If Status <> TaskStatus.Err Then SetTaskCompleted()
		End Try
	End Sub

	Private Sub ProcessActionData()

		' Each enabled manager gets its own Begin/End audit pair, so the log shows which section
		' was running.
		If LeaseManager Then
			NotificationAuditLog_Insert("Lease", "0", "", "", "0", "", "", "1", _
			 "Begin Lease Manager")

			LeaseNotification(UseAutoNotification)

			NotificationAuditLog_Insert("Lease", "0", "", "", "0", "", "", "1", _
			 "End Lease Manager")
		End If

		If ContractManager Then
			NotificationAuditLog_Insert("Contract", "0", "", "", "0", "", "", "1", _
			 "Begin Contract Manager")

			ContractNotification(UseAutoNotification)

			NotificationAuditLog_Insert("Contract", "0", "", "", "0", "", "", "1", _
			  "End Contract Manager")

		End If

	End Sub

	''' <summary>
	''' Returns 0 when the query fails or returns no rows, because count is never assigned in those
	''' cases.
	''' </summary>
	Private Function GetErrorCountForActionDateProcessing(ByVal sID As String) As Long
		Dim sErr As String = String.Empty
		Dim ds As DataSet
		Dim count As Long

		' Single quotes in sID are doubled before being embedded in the Execute string, so a quote
		' cannot end the literal early.
		If RENVATECGeneric.RENVATECGeneric_ListAll("Execute [qryRENVATECNotificationAuditLog_GetErrorCount] '" & Replace(sID, "'", "''") & "'", "tbNotificationAuditLog", ds, sErr, False) Then

			If ds.Tables("tbNotificationAuditLog").Rows.Count > 0 Then
				count = RENVATECMiscFunctions.EvalNull(ds.Tables("tbNotificationAuditLog").Rows(0)("ErrorCount"))
			End If

		End If

		Return count

	End Function

End Class
