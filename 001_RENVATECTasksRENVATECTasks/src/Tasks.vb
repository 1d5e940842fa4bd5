' Holds two background tasks. TaskAutoNotification processes monitor data and walks the stores in
' warning or error. For each store it checks a repeat-interval throttle, maps alarm state and
' service to a notice type, and sends a fixed-width, colon-separated message; it can also gather
' those lines into one system-level summary. TaskCubeSecurity creates a report-portal account for
' every entity on every configured host. Both tasks end through a Finally block that marks them
' completed unless the status is Err.
Imports Brinofen.Services
Imports Brinofen.Configuration
Imports Brinofen.Common.Data
Imports Mx.MessageQueuing
Imports System.Messaging
Imports Brinofen.Common
Imports RENVATEC.Generic
Imports Mx.BusinessObjects.Labour
Imports Mx.Services.Labour
Imports Mx.MsmqLibs
Imports Mx.Polling.POSixml
Imports Mx.Reporting
Imports MXODBCServer
Imports Mx.Services.AssetManagement
Imports Mx.Exports.Interfaces
Imports Mx.BusinessObjects.AssetManagement
Imports System.Collections.Generic
Imports Brinofen.BusinessObjects
Imports System.Text
Imports RENVATEC.Utilities

#Region "Miscellaneous Tasks"

Public Class TaskAutoNotification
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

	''' <summary>
	''' When SetTaskRunning returns False, Finally skips SetTaskCompleted and the task stays in
	''' Err.
	''' </summary>
	Public Overrides Sub ProcessTask()
		Try

			If SetTaskRunning() = False Then
				Exit Sub
			End If

			SetStatusMsg("Processing data")

			RENVATECPolledLog.PolledLog_Insert("0", "", "", "", "0", "", 0, "Begin Auto Notification Processing", "", 0, 0, _
							 "Begin Processing: " + Format(Now(), "dd-MMM-yyyy hh:mm:ss"), _
							 "<insert page here>", "ProcessData", "")

			Mx.Services.MonitorService.ProcessRawData()

			Dim monitors As MonitorList

			' Only monitors returned here are considered, and nothing is sent when the list is
			' empty.
			monitors = Mx.Services.MonitorService.GetStoresWithWarningOrError

			If monitors.Count > 0 Then

				Dim smbBody As New StringBuilder()

				' The summary is built only if at least one SystemControllerMonitorSummary
				' auto-notification is configured.
				Dim bIncludeSystemControllerAlertSummary As Boolean = AutoNotificationService.GetByNoticeType(AutoNotification.AutoNotificationType.SystemControllerMonitorSummary, Nothing).Count > 0

				For Each monitorProblem As Monitor In monitors

					With monitorProblem

						Dim entity As Mx.BusinessObjects.Entity = EntityService.GetEntityByEntityID(.EntityID)

						' AndAlso short-circuits, so CheckEmailTime runs only for monitors with an
						' existing entity, InUse set and ReactivateAlarm equal to DATETIME_NULL.
						If Not entity Is Nothing AndAlso .InUse AndAlso .ReactivateAlarm = MxConstants.DATETIME_NULL AndAlso CheckEmailTime(monitorProblem) Then

							Dim noticeType As AutoNotification.AutoNotificationType = GetAutoNotificationType(monitorProblem)

							' Monitors whose alarm state and service have no mapped notice type
							' are skipped. Their AlertLastSent is left unchanged.
							If noticeType <> AutoNotification.AutoNotificationType.undefined Then

								'set a notification message for each alert that was turned on
								Dim subject As String = SiteIdentityService.GetSiteName(.EntityID) + ": " + EnumUtils(Of AutoNotification.AutoNotificationType).GetDescription(noticeType) + ": " + monitorProblem.Entity
								Dim msg As String = GetNotificationMsg(noticeType, monitorProblem)

								'send auto notification
								AutoNotificationService.SendAutoNotificationByNoticeType(noticeType, subject, SiteIdentityService.GetSiteName(.EntityID) + ": " + msg, 0, .EntityID)

								If bIncludeSystemControllerAlertSummary Then
									smbBody.AppendLine(msg)
								End If

								' Recording the send time here is what CheckEmailTime later
								' compares against to hold back repeats.
								Mx.Services.MonitorService.UpdateAlertLastSent(.EntityID, .ServiceType, .ServiceFunction)

							End If

						End If

					End With

				Next

				' The summary goes out only when it is enabled and at least one monitor actually
				' produced a message.
				If bIncludeSystemControllerAlertSummary AndAlso smbBody.Length > 0 Then
					' The first row of entity type 1 is taken as the system entity. This assumes
					' at least one such row exists.
					Dim systemEntityId As Long = EntityService.ListByEntityTypeID(1).Tables(0).Rows(0).Item("EntityId")
					' Puts the site name on its own header line above the per-store lines.
					smbBody.Insert(0, SiteIdentityService.GetSiteName(systemEntityId) + " : " + vbCrLf)
					AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.SystemControllerMonitorSummary, _
					 "System Monitor Alert", _
					 smbBody.ToString(), _
					 0, _
					 systemEntityId)
				End If

			End If

			RENVATECPolledLog.PolledLog_Insert("0", "", "", "", "0", "", 0, "End Auto Notification Processing", "", 0, 0, _
			 "End Processing: " + Format(Now(), "dd-MMM-yyyy hh:mm:ss"), _
			 "<insert page here>", "ProcessData", "")

		Finally
			If Status <> TaskStatus.Err Then SetTaskCompleted()
		End Try
	End Sub

	''' <summary>
	''' Splits a line on colons into at most three padded cells, then puts the remainder in a final
	''' cell. Example: "A:B:C:D:E" gives cells "A", "B", "C", then "D:E" unsplit. A line without
	''' colons becomes one cell, "" returns "", and Nothing returns Nothing.
	''' </summary>
	Public Function ConvertEmailLineToHTML(ByVal line As String) As String
		If line Is Nothing Then
			Return Nothing
		End If
		Dim result As String = ""
		Dim line_index As Integer = 0
		Dim indexOfColon As Integer
		Dim column_index As Integer = 1
		Do
			' The search starts just past the previous colon, so each colon is consumed once.
			indexOfColon = line.IndexOf(":", line_index)
			If indexOfColon = -1 Then
				Exit Do
			End If
			result = result & "<td style=""PADDING-RIGHT:10px"">" & line.Substring(line_index, indexOfColon - line_index) & "</td>"
			line_index = indexOfColon + 1
			' When the colon is the last character the loop stops, and no empty trailing cell is
			' produced.
			If indexOfColon + 1 >= line.Length Then
				Exit Do
			End If
			column_index += 1
		Loop While column_index <= 3
		' Text after the last consumed colon, including any further colons, goes into an unpadded
		' cell.
		If line_index < line.Length Then
			result = result & "<td>" & line.Substring(line_index) & "</td>"
		End If
		Return result
	End Function

	''' <summary>
	''' Example: Status 1, AlertLastSent 08:00 and AlarmWarningRepeatHours 4 give True only from
	''' 12:00 on, compared against UtcNow.
	''' </summary>
	Public Function CheckEmailTime(ByVal monitorProblem As Mx.BusinessObjects.Monitor) As Boolean
		'  If Alert Last Sent is DbNull
		'    Then True
		'  Else
		'  If Status = Warning
		'    Then AlertLastSent + AlarmWarningRepeatHours
		'  ElseIf Status = Error
		'    Then AlertLastSent + AlarmErrorRepeatHours
		'  Else False
		'  EndIf Current UTC Now >= AlertLastSent + <hours>
		'    Then True
		'  Else False
		'  EndIf
		'  EndIf

		If monitorProblem.AlertLastSent.GetType().Equals(DBNull.Value.GetType()) Then
			Return True
		End If

		Dim tDate As Date

		' Status values other than 1 and 2 always return False, so those monitors are never
		' emailed.
		If monitorProblem.Status = 1 Then
			tDate = monitorProblem.AlertLastSent.AddHours(monitorProblem.AlarmWarningRepeatHours)
		ElseIf monitorProblem.Status = 2 Then
			tDate = monitorProblem.AlertLastSent.AddHours(monitorProblem.AlarmErrorRepeatHours)
		Else
			Return False
		End If

		If Date.UtcNow >= tDate Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Warnings need AlarmActive exactly 2, while errors accept AlarmActive 1 or higher. For
	''' example, AlarmActive 1 with Status 1 returns undefined. ServerManager matches any
	''' ServiceFunction.
	''' </summary>
	Private Function GetAutoNotificationType(ByVal monitorProblem As Monitor) As AutoNotification.AutoNotificationType

		With monitorProblem

			'check to see if Alert is Warning and is turned on
			If .AlarmActive = 2 AndAlso .Status = 1 Then
				If .ServiceType = "LiveLink" AndAlso .ServiceFunction = "Awake" Then
					Return AutoNotification.AutoNotificationType.LiveLinkAwakeWarning
				ElseIf .ServiceType = "Polling" AndAlso .ServiceFunction = "Latest Data" Then
					Return AutoNotification.AutoNotificationType.PollingLatestDataDelayWarning
				ElseIf .ServiceType = "Polling" AndAlso .ServiceFunction = "Data Processed" Then
					Return AutoNotification.AutoNotificationType.PollingDelayWarning
				ElseIf .ServiceType = "ServerManager" Then
					Return AutoNotification.AutoNotificationType.TaskSummaryWarning
				End If
			ElseIf .AlarmActive >= 1 AndAlso .Status = 2 Then
				If .ServiceType = "LiveLink" AndAlso .ServiceFunction = "Awake" Then
					Return AutoNotification.AutoNotificationType.LiveLinkAwakeError
				ElseIf .ServiceType = "Polling" AndAlso .ServiceFunction = "Latest Data" Then
					Return AutoNotification.AutoNotificationType.PollingLatestDataDelayError
				ElseIf .ServiceType = "Polling" AndAlso .ServiceFunction = "Data Processed" Then
					Return AutoNotification.AutoNotificationType.PollingDelayError
				ElseIf .ServiceType = "ServerManager" Then
					Return AutoNotification.AutoNotificationType.TaskSummaryError
				End If
			End If

		End With

		Return AutoNotification.AutoNotificationType.undefined

	End Function

	''' <summary>
	''' Returns "" for undefined or unmapped notice types. Otherwise it returns store, service,
	''' status and detail joined by " : ".
	''' </summary>
	Private Function GetNotificationMsg(ByVal noticeType As AutoNotification.AutoNotificationType, ByVal monitorProblem As Monitor) As String

		Dim msg As String = ""
		Dim serviceType As String = ""
		Dim status As String = ""
		Dim detail As String = ""

		With monitorProblem

			Select Case noticeType
				Case AutoNotification.AutoNotificationType.LiveLinkAwakeWarning
					serviceType = "Live Link"
					status = "Warning"
					detail = "Awake signal NOT received since " + monitorProblem.RawValue
				Case AutoNotification.AutoNotificationType.PollingLatestDataDelayWarning
					serviceType = "Polling"
					status = "Warning"
					detail = "Data NOT received since " + monitorProblem.RawValue
				Case AutoNotification.AutoNotificationType.PollingDelayWarning
					serviceType = "Polling"
					status = "Warning"
					detail = "Data last processed at " + monitorProblem.RawValue
				Case AutoNotification.AutoNotificationType.TaskSummaryWarning
					serviceType = "Server Manager"
					status = "Warning"
					detail = "Task duration is " + monitorProblem.RawValue
				Case AutoNotification.AutoNotificationType.LiveLinkAwakeError
					serviceType = "Live Link"
					status = "Error"
					detail = "Awake signal NOT received since " + monitorProblem.RawValue
				Case AutoNotification.AutoNotificationType.PollingLatestDataDelayError
					serviceType = "Polling"
					status = "Error"
					detail = "Data NOT received since " + monitorProblem.RawValue
				Case AutoNotification.AutoNotificationType.PollingDelayError
					serviceType = "Polling"
					status = "Error"
					detail = "Data last processed at " + monitorProblem.RawValue
				Case AutoNotification.AutoNotificationType.TaskSummaryError
					serviceType = "Server Manager"
					status = "Error"
					detail = "Task duration is " + monitorProblem.RawValue
			End Select

			If serviceType <> "" Then

				' Padding to widths 40/20/10/70 lines the columns up in the plain-text summary.
				' Longer values are not truncated and push later columns right.
				Dim store As String = monitorProblem.Entity.PadRight("40")
				serviceType = serviceType.PadRight("20")
				status = status.PadRight("10")
				detail = detail.PadRight("70")

				' With three " : " separators, ConvertEmailLineToHTML gives store, service and
				' status their own cells and keeps the detail whole even if RawValue contains
				' colons, as long as the store name has none.
				msg = String.Format("{0} : {1} : {2} : {3}", _
					store, _
					serviceType, _
					status, _
					detail)

			End If

		End With

		Return msg

	End Function

#End Region

End Class

Public Class TaskCubeSecurity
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
			' Set the task as running
			If SetTaskRunning() = False Then Exit Sub

			SetStatusMsg("Loading entity list...")

			Dim objEntitiesDataset As System.Data.DataTable

			' ReportPortalDomain, when set, is used as the host list, and CubeSecurityHosts is
			' used otherwise. For example, "srv1,,srv2" splits into three entries, and the empty
			' one is skipped.
			Dim tmpStr As String = If(String.IsNullOrEmpty(MxAppSettings.ReportPortalDomain), MxAppSettings.CubeSecurityHosts, MxAppSettings.ReportPortalDomain)
			Dim hostList() As String = tmpStr.Split(",".ToCharArray())

			' Nothing is created unless an NT group is configured.
			If MxAppSettings.ReportPortalNtGroup.Length > 0 Then
				objEntitiesDataset = EntityService.ListAll().Tables(0)
				Dim nCurrentStore As Integer = 0
				Dim bSuppressStatusMessage As Boolean = False
				For Each drEntityRow As DataRow In objEntitiesDataset.Rows
					' Cancellation is checked once per entity. Exit Sub still runs the Finally
					' block.
					If Cancelled Then
						Exit Sub
					End If
					Dim strEntityName As String = SiteIdentityService.GetSiteShortName(drEntityRow("EntityID")) & ": " & drEntityRow("Entity")
					nCurrentStore += 1
					If (Not bSuppressStatusMessage) Then
						SetStatusMsg("Adding user (" & nCurrentStore & "/" & objEntitiesDataset.Rows.Count & "): " & strEntityName)
					End If
					Dim integration As New Brinofen.Common.Security.ReportPortalIntegration(MxAppSettings.ReportPortalNtGroup, drEntityRow("EntityID"), MxAppSettings.ReportPortalDomain)
					For Each rId As String In hostList
						If (rId.Length > 0) Then

							' Errors are caught per host, so one failing host does not stop the
							' other hosts or entities.
							Try
								integration.CreateEntityAccountRemote(rId, strEntityName)
							Catch ex As Exception
								SetStatusMsg("Exception: " & ex.Message)
								' After the first exception, progress messages stop, so the
								' exception text stays as the visible status.
								bSuppressStatusMessage = True
							End Try
						End If
					Next
				Next

			End If
		Finally
			If Status <> TaskStatus.Err Then SetTaskCompleted()
		End Try
	End Sub

#End Region

End Class

#End Region
