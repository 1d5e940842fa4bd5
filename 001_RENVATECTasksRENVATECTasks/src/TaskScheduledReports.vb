Option Strict On
Option Explicit Off

Imports Brinofen.Services
Imports RENVATEC.Utilities
Imports Brinofen.BusinessObjects
Imports System.Collections.Generic
Imports Brinofen.Reporting

''' -----------------------------------------------------------------------------
''' <summary>
''' Scheduled reports generation task class.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class TaskScheduledReports
    Inherits Task

#Region " Constructors "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal name As String, _
                   ByVal logPath As String, _
                   ByVal lockFilePath As String, _
                   ByVal lockTask As Boolean)
        MyBase.New(name, logPath, lockFilePath, lockTask)
    End Sub

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pre generate reports for scheduled actions that generate them.
    ''' Add any exceptions that occur to the email text and email.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub ProcessTask()
        Try
            ' A task that could not be set running is left in Err by the Finally block.
            If Not SetTaskRunning() Then Exit Sub

            Dim actionItemFilter As New ActionItemFilterArguments
            actionItemFilter.StartDate = Date.Now.Date
            actionItemFilter.EndDate = Date.Now.Date

            'only care about offline reports for now (used to generate an email)
            actionItemFilter.ActionTypeID = 5
            ' Only today's instances are fetched, keyed by day, and only for the action type
            ' set above.
            Dim actionItems As Dictionary(Of DateTime, ActionItemInstanceList) = ActionItemService.GetAllInstances(actionItemFilter, True)

            ' An empty result means no email is sent at all.
            Dim exceptions = ProduceReports(actionItems)

            'any exceptions - email
            For Each title As String In exceptions.Keys

                Dim subject As String
                Dim body As String

                subject = String.Format("Scheduled Report generation failed: {0}", title)
                ' Exception.ToString includes the type, message and stack trace, so the email
                ' carries the full failure detail.
                body = String.Format("{0}", exceptions.Item(title).ToString)

                'auto send email
                AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.GeneralNotification, subject, body, MxProfile.CurrentOrSystemUser.UserID)

            Next
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Produce all reports for given action item instances.
    ''' </summary>
    ''' <param name="actionItems">Action item instances keyed by day.</param>
    ''' -----------------------------------------------------------------------------
    Private Function ProduceReports(actionItems As Dictionary(Of DateTime, ActionItemInstanceList)) As Dictionary(Of String, Exception)

        ' Each report is produced inside its own Try, so one failure does not stop the
        ' remaining reports from being generated.
        Dim exExceptions As New Dictionary(Of String, Exception)

        For Each dayKey As DateTime In actionItems.Keys
            For Each actionItem As ActionItemInstance In actionItems(dayKey)
                Try
                    ' An item whose ActionItem is not a ReportActionItem fails the cast here
                    ' and is recorded like any other failure.
                    Pregenerate.ProduceScheduledReport(CType(actionItem.ActionItem, ReportActionItem))

                Catch ex As Exception
                    ' Failures are keyed by report title, which gives one email per failed
                    ' report title; a later failure under the same title replaces the earlier one.
                    exExceptions(If(actionItem.Title, String.Empty)) = ex
                End Try
            Next
        Next

        Return exExceptions

    End Function

End Class
