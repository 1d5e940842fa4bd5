' Runs the scheduled exception-report job. ProcessTask stamps the job's last run time and then
' hands over to ProcessExceptionData. ProcessExceptionData reads each exception definition, turns
' its day counts into a begin and end date, and asks GenerateExceptionReport for a head-office
' copy and for per-store copies. GenerateExceptionReport renders and mails a report only when
' CheckExceptionExists finds matching rows, so a clean period produces no file and no mail.
' CheckExceptionExists builds an Execute statement for one of seven stored procedures, chosen by
' the exception code, and treats any returned row as a hit.
Imports System
Imports System.data
Imports Brinofen.Data.RestrictionDelegates
Imports Brinofen.Exports.Interfaces
Imports Brinofen.BusinessObjects
Imports RENVATEC.Utilities
Imports RENVATEC.Generic.RENVATECMiscFunctions
Imports Brinofen.Reporting
Imports RENVATEC.Utilities.RENVATECTask
Imports system.Threading

Public Class TaskExceptions
    Inherits Task

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.new(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        Dim sSQL As String
        Dim sErr As String = String.Empty

        ' The last-run stamp is written before any report work, so it moves forward even when no
        ' exception is found or a later report fails.
        sSQL = "Update tbAutoManager Set LastRunTime= GETDATE() where ProcessID=3 "

        ' There is no Catch here, so an exception from the update or from ProcessExceptionData
        ' still reaches the caller once the Finally has run.
        Try
            ' Continue only if the Task is ReadyToStart
            If Not SetTaskRunning() Then
                Exit Sub
            End If

            SetStatusMsg("Processing exceptions")

            ' Run only when the update succeeded
            If RENVATEC.Generic.RENVATECGeneric.RENVATECGeneric_Execute(sSQL, sErr) Then
                ProcessExceptionData()
            End If
        Finally
            ' Skipped when SetTaskRunning returned False, which leaves the task in Err.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub ProcessExceptionData()
        Dim DataRow As DataRow
        Dim dsStores As DataSet
        Dim sCode As String
        Dim sEndDate As String
        Dim sBeginDate As String
        Dim sAmount As String
        Dim sEMail As String
        Dim sReportFormatDesc As String
        Dim sReportFormat As String
        Dim sReportName As String
        Dim ds As DataSet = Nothing
        Dim iPreviousDay As Integer
        Dim sReportEndDate As String

        Try
            ' The returned DataSet must hold a table named tbException; a Nothing result or any
            ' exception ends the run quietly, with nothing logged.
            ds = Brinofen.Services.ExceptionService.ListForReportGeneration()
            If ds Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try


        For Each DataRow In ds.Tables("tbException").Rows
            ' Every working value is cleared for each definition, so no address or date from the
            ' previous row carries into this one.
            sReportFormatDesc = ""
            sReportName = ""
            sReportFormat = ""
            sEndDate = ""
            sAmount = ""
            sBeginDate = ""
            sEMail = ""
            sReportEndDate = ""

            sReportFormatDesc = "PDF"
            sCode = EvalNull(DataRow.Item("ExceptionCode"))
            sReportName = EvalNull(DataRow.Item("ExceptionReport"))
            ' Val reads only a leading number, so an empty or non-numeric PreviousDay becomes 0
            ' and the window ends today.
            iPreviousDay = Val(EvalNull(DataRow.Item("PreviousDay")))
            If iPreviousDay > 0 Then
                sEndDate = Format(DateAdd("d", -1 * iPreviousDay, Now), "dd-MMM-yyyy")
            Else
                sEndDate = Format(Now, "dd-MMM-yyyy")
            End If
            ' Criteria is the window length in days, counting both ends, so the begin date is the
            ' end date minus (Criteria - 1). For example, PreviousDay 1 and Criteria 7 give an end
            ' of yesterday and a begin six days before it, seven days in all; a Criteria of 0 puts
            ' the begin one day after the end.
            sBeginDate = Format(DateAdd("d", -1 * (Val(EvalNull(DataRow.Item("Criteria"))) - 1), CDate(sEndDate)), "dd-MMM-yyyy")
            sReportEndDate = Format(CDate(sEndDate), "dd-MMM-yyyy")
            ' Passing the amount through Val and ToString keeps it numeric text, "0" for an empty
            ' or non-numeric column, because it is spliced unquoted into the stored procedure
            ' call.
            sAmount = Val(EvalNull(DataRow.Item("ExceptionAmount"))).ToString
            ' The flag counts as set when its text is "1" or "True", which covers both a numeric
            ' and a boolean column value.
            If EvalNull(DataRow.Item("NotifyHO")) = "1" OrElse EvalNull(DataRow.Item("NotifyHO")) = "True" Then
                sEMail = EvalNull(DataRow.Item("EMail"))
                ' Store id 0 makes this the head-office copy, mailed to the address on the
                ' definition row.
                GenerateExceptionReport(sCode, sBeginDate, sReportEndDate, sAmount, sEMail, sReportFormatDesc, sReportName, True, 0)
            End If

            If EvalNull(DataRow.Item("NotifyStores")) = "1" OrElse EvalNull(DataRow.Item("NotifyStores")) = "True" Then
                ' A failure to list the stores is swallowed, and the next definition still runs.
                ' A failure for one store is logged, and the next store still gets its report.
                Try
                    dsStores = Brinofen.Services.EntityService.ListAll()
                    If ds Is Nothing Then Exit Try

                    ' EntityID is converted before the per-store Try, so a value that can't become
                    ' a Long throws to the outer Catch and ends the store loop for this
                    ' definition.
                    For Each storeRow As DataRow In dsStores.Tables(0).Rows

                        Dim storeId As Long = CType(storeRow("EntityID"), Long)
                        Try
                            ' This check passes the store id, and GenerateExceptionReport checks
                            ' again with entity "0". A store copy therefore needs rows from both
                            ' queries, and it goes to the store's Contact_Email.
                            If CheckExceptionExists(sCode, sBeginDate, sReportEndDate, sAmount, storeId) Then
                                sEMail = EvalNull(storeRow("Contact_Email"))
                                GenerateExceptionReport(sCode, sBeginDate, sReportEndDate, sAmount, sEMail, sReportFormatDesc, sReportName, True, storeId)
                            End If
                        Catch ex As Exception
                            Log("Error: [" & sCode & "] exception report for store " & storeId & " - " & ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Produces one report for the given window and store and mails it when bEMail is True;
    ''' sReportFormat goes straight to ProduceReport, and entityId becomes both the StoreId
    ''' parameter and the notification's entity.
    ''' </summary>
    Public Sub GenerateExceptionReport(ByVal sExceptionCode As String,
                                 ByVal sBeginDate As String, _
                                 ByVal sEndDate As String, _
                                 ByVal sExceptionAmount As String, _
                                 ByVal sEMail As String, _
                                 ByVal sReportFormat As String, _
                                 ByVal sReportName As String, _
                                 ByVal bEMail As Boolean, _
                                 ByVal entityId As Long)

        Dim sReportFileName As String
        Dim sTo As String
        Dim bContinue As Boolean = False

        ' Only the seven codes below are checked; any other code leaves bContinue False, so
        ' nothing is rendered or mailed.
        Select Case EvalNull(sExceptionCode)
            Case "Refunds", _
                 "Training Mode", _
                 "Deletion Before", _
                 "Deletion After", _
                 "Closing/Opening Reading", _
                 "Undefined Sales", _
                 "Hourly Gap"

                ' The existence check runs with entity "0" whatever entityId is, and the amount
                ' goes through Val once more.
                bContinue = CheckExceptionExists(sExceptionCode, sBeginDate, sEndDate, Val(sExceptionAmount).ToString)
            Case Else
        End Select

        If bContinue Then

            ' produce report
            Dim report As Brinofen.Reporting.IMxReport = Brinofen.Reporting.ReportFactory.CreateReport(sReportName, "", False)

            Brinofen.Reporting.ReportUtility.SetParameterValue(report, ReportParameter.ParameterType.StoreId, entityId.ToString)
            Brinofen.Reporting.ReportUtility.SetParameterValue(report, ReportParameter.ParameterType.BeginDate, sBeginDate)
            Brinofen.Reporting.ReportUtility.SetParameterValue(report, ReportParameter.ParameterType.EndDate, sEndDate)
            Brinofen.Reporting.ReportUtility.SetParameterValue(report, ReportParameter.ParameterType.ExceptionAmount, sExceptionAmount)

            ' ProduceReport's return value is used as the attachment file name for the
            ' notification below.
            sReportFileName = Brinofen.Reporting.ReportUtility.ProduceReport(report, sReportFormat, "server", False, Nothing, Brinofen.Reporting.ReportUtility.ReportCreationOptions.None)

            If bEMail Then

                ' Check if the report should be emailed
                If bContinue Then

                    sTo = sEMail
                    Dim sMessage As String = "Hello" & vbCrLf & vbCrLf
                    sMessage = sMessage & "Exception Report Attached." & vbCrLf & vbCrLf
                    sMessage = sMessage & "Thank You" & vbCrLf & vbCrLf
                    ' The body is fixed text and only the subject varies, e.g. "Refunds -
                    ' Exception Report.".
                    Dim sSubject As String = sExceptionCode & " - Exception Report."

                    Brinofen.Services.AutoNotificationService.SendAutoNotificationByNoticeType(Brinofen.BusinessObjects.AutoNotification.AutoNotificationType.Exception, _
                                                                  sSubject, _
                                                                  sMessage, _
                                                                  0, _
                                                                  entityId, _
                                                                  sReportFileName, _
                                                                  sTo, _
                                                                  Nothing)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the procedure for sExceptionCode returns at least one row for the window,
    ''' amount and entity; an unknown code, a failed query or any exception gives False.
    ''' </summary>
    Private Function CheckExceptionExists(ByVal sExceptionCode As String,
                                        ByVal sPar1 As String,
                                        ByVal sPar2 As String,
                                        ByVal sPar3 As String,
                                        Optional ByVal entityID As String = "0") As Boolean
        CheckExceptionExists = False

        Dim sSQL As String
        Dim sError As String = String.Empty
        Dim DataSet As DataSet = Nothing

        Try
            ' Every branch builds the same shape, with the dates quoted and the amount and entity
            ' unquoted; for Refunds with amount 50 and the default entity this gives: Execute
            ' qryRENVATECExceptionRefund_ListByPolledDate 'begin', 'end', 50, 0.
            Select Case sExceptionCode
                Case "Refunds"
                    sSQL = "Execute qryRENVATECExceptionRefund_ListByPolledDate "
                    sSQL = sSQL & "'" & sPar1 & "', " ' Begin Date
                    sSQL = sSQL & "'" & sPar2 & "', " ' End Date
                    sSQL = sSQL & sPar3 ' Exception Amount
                    sSQL = sSQL & ", " & entityID
                Case "Training Mode"
                    sSQL = "Execute qryRENVATECExceptionTrainingMode_ListByPolledDate "
                    sSQL = sSQL & "'" & sPar1 & "', " ' Begin Date
                    sSQL = sSQL & "'" & sPar2 & "', " ' End Date
                    sSQL = sSQL & sPar3 ' Exception Amount
                    sSQL = sSQL & ", " & entityID
                Case "Deletion Before"
                    sSQL = "Execute qryRENVATECExceptionDeletionBefore_ListByPolledDate "
                    sSQL = sSQL & "'" & sPar1 & "', " ' Begin Date
                    sSQL = sSQL & "'" & sPar2 & "', " ' End Date
                    sSQL = sSQL & sPar3 ' Exception Amount
                    sSQL = sSQL & ", " & entityID
                Case "Deletion After"
                    sSQL = "Execute qryRENVATECExceptionDeletionAfter_ListByPolledDate "
                    sSQL = sSQL & "'" & sPar1 & "', " ' Begin Date
                    sSQL = sSQL & "'" & sPar2 & "', " ' End Date
                    sSQL = sSQL & sPar3 ' Exception Amount
                    sSQL = sSQL & ", " & entityID
                Case "Closing/Opening Reading"
                    sSQL = "Execute qryRENVATECExceptionClosingOpening_ListDifference "
                    sSQL = sSQL & "'" & sPar1 & "', " ' Begin Date
                    sSQL = sSQL & "'" & sPar2 & "', " ' End Date
                    sSQL = sSQL & sPar3 ' Exception Amount
                    sSQL = sSQL & ", " & entityID
                Case "Undefined Sales"
                    sSQL = "Execute qryRENVATECExceptionUndefinedSalesItem_ListByPolledDate "
                    sSQL = sSQL & "'" & sPar1 & "', " ' Begin Date
                    sSQL = sSQL & "'" & sPar2 & "', " ' End Date
                    sSQL = sSQL & sPar3 ' Exception Amount
                    sSQL = sSQL & ", " & entityID
                Case "Hourly Gap"
                    sSQL = "Execute qryRENVATECExceptionTime_ListByPolledDate "
                    sSQL = sSQL & "'" & sPar1 & "', " ' Begin Date
                    sSQL = sSQL & "'" & sPar2 & "', " ' End Date
                    sSQL = sSQL & sPar3 ' Exception Amount
                    sSQL = sSQL & ", " & entityID
                Case Else
                    ' An empty statement makes the check below skip the database call, so the
                    ' result stays False.
                    sSQL = ""
            End Select

            ' Rows land in a table named tbE; when ListAll reports failure, the function keeps its
            ' False default.
            If sSQL <> "" AndAlso
                RENVATEC.Generic.RENVATECGeneric.RENVATECGeneric_ListAll(sSQL, "tbE", DataSet, sError, False) Then

                If DataSet.Tables("tbE").Rows.Count > 0 Then
                    ' we have a positive result for the query
                    CheckExceptionExists = True
                End If
            End If
        Catch
        End Try
    End Function
End Class
