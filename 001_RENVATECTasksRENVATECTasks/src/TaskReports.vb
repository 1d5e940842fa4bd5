' Regenerates the advanced Excel reports returned by a stored query. For each report, DoReGenerate
' rebuilds the workbook, records an audit entry and clears the in-progress mark. Regenerate then
' starts an external zip program on the workbook. After each report its generation date is
' updated, and after the loop the pending regeneration request is cleared. CheckReportIsRunning
' and SetReportToRunning work with the same in-progress state through stored queries.
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.RENVATECUtils
Imports RENVATEC.Generic
Imports Brinofen.Data.SqlClient

Partial Public Class TaskReports : Inherits Task

    Public CheckBoxAdvReportsAutoGen As Boolean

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
            SetStatusMsg("Processing reports")
            GetReportsAndProcess()

        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Public Sub GetReportsAndProcess()

        Dim ds As DataSet
        Dim strError As String
        Dim rowIndex As Integer

        strError = String.Empty

        If Not Me.Cancelled Then
            ' When the listing query fails, no report is regenerated, but the request is still
            ' cleared below.
            If RENVATECGeneric_ListAll("Execute qryRENVATECReportAdvanced_GetServerReGenReports ", "tbReportAdvanced", ds, strError, False) Then
                With ds.Tables("tbReportAdvanced")
                    If .Rows.Count > 0 Then
                        For rowIndex = 0 To .Rows.Count - 1
                            ' Status reads like "2 of 5 - Title", with a null title evaluated
                            ' through EvalNull.
                            SetStatusMsg((rowIndex + 1) & " of " & .Rows.Count & " - " & EvalNull(.Rows(rowIndex)("Title")))
                            Regenerate(.Rows(rowIndex)("ReportAdvancedID"), .Rows(rowIndex)("ReportFileName"))
                            ' This update runs for every listed report whatever the regeneration
                            ' outcome, and DoReGenerate runs the same update again on success.
                            RENVATECGeneric_Execute("Execute qryRENVATECReportAdvanced_UpdateGenDate " & .Rows(rowIndex)("ReportAdvancedID"), strError)
                            If Cancelled Then
                                Exit For
                            End If
                        Next
                    End If
                End With
            End If
            ' Runs after the loop even when it was cancelled partway, so unprocessed reports are
            ' not requested again by this flag.
            RENVATECGeneric_Execute("Execute qryRENVATECAutoManagerRequest_ClearRequest  'AdvReportsRegen' ", strError)
        End If

    End Sub


    Public Sub Regenerate(ByVal SReportID As String, ByVal sReportFilePath As String)

        Dim ReportFilenameZip As String
        Dim Command As String

        DoReGenerate("C:\SiteData\RENVATEC\" & Brinofen.Configuration.MxAppSettings.ReportDBName & "\AdvancedReports\" & sReportFilePath, SReportID)
        ' Replace changes every case-sensitive ".xls": "Sales.xls" becomes "Sales.zip", and
        ' "Sales.xlsx" becomes "Sales.zipx".
        ReportFilenameZip = Replace(sReportFilePath, ".xls", ".zip")
        ' Every path is quoted so that spaces in folder or file names survive as single arguments.
        Command = Chr(34) & Brinofen.Configuration.MxAppSettings.WinZipPath & Chr(34) & " -o " & Chr(34) & "C:\SiteData\RENVATEC\" & Brinofen.Configuration.MxAppSettings.ReportDBName & "\AdvancedReports\" & ReportFilenameZip & Chr(34) & " " & Chr(34) & "C:\SiteData\RENVATEC\" & Brinofen.Configuration.MxAppSettings.ReportDBName & "\AdvancedReports\" & sReportFilePath & Chr(34)

        Try

            ' Shell starts the zip program without waiting for it, and any exception from starting
            ' it is discarded, so the next report starts at once.
            Shell(Command, AppWinStyle.MinimizedFocus)

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Stays True when the first listing fails or returns a row, and is True again when the
    ''' second listing finds the given report in progress. Then sReportTitle names the report
    ''' already running.
    ''' </summary>
    Private Function CheckReportIsRunning(ByVal sID As String, ByRef sReportTitle As String) As Boolean

        Dim ds As DataSet
        Dim strError As String
        Dim drw As DataRow

        strError = String.Empty
        CheckReportIsRunning = True
        sReportTitle = ""
        If RENVATECGeneric_ListAll("Execute qryRENVATECReportAdvanced_ListByInProgress ", "tbReportAdvanced", ds, strError, False) Then
            If ds.Tables("tbReportAdvanced").Rows.Count > 0 Then
                drw = ds.Tables("tbReportAdvanced").Rows(0)
                sReportTitle = EvalNull(drw("Title"))
            Else
                CheckReportIsRunning = False
            End If
        End If

        If CheckReportIsRunning = False Then
            'Try to see if we can flag report as running
            If RENVATECGeneric_ListAll("Execute qryRENVATECReportAdvanced_ListByIDInProgress " & sID, "tbReportAdvanced", ds, strError, False) Then
                If ds.Tables("tbReportAdvanced").Rows.Count > 0 Then
                    drw = ds.Tables("tbReportAdvanced").Rows(0)
                    sReportTitle = EvalNull(drw("Title"))
                    CheckReportIsRunning = True
                Else
                    CheckReportIsRunning = False
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Claims a report by writing a fresh GUID as its in-progress code and reading the row back.
    ''' The result is True only when the returned code equals this GUID, so a claim overwritten by
    ''' another run reports False.
    ''' </summary>
    Private Function SetReportToRunning(ByVal sID As String) As Boolean

        Dim ds As DataSet
        Dim strError As String
        Dim sGUID As String

        strError = String.Empty
        sGUID = Guid.NewGuid().ToString()
        SetReportToRunning = False
        If RENVATECGeneric_ListAll(" Execute qryRENVATECReportAdvanced_SetInProgress " & sID & ", '" & sGUID & "'", "tbReportAdvanced", ds, strError, False) Then
            If ds.Tables("tbReportAdvanced").Rows.Count > 0 Then
                If EvalNull(ds.Tables("tbReportAdvanced").Rows(0)("InProgressCode")) = sGUID Then
                    'OK
                    SetReportToRunning = True
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Resets the report's in-progress mark. Any error text goes into a local and is not returned.
    ''' </summary>
    Private Function ClearInProgress(ByVal sReportID As String)

        Dim strError As String

        strError = String.Empty
        Call RENVATECGeneric_Execute("Execute qryRENVATECReportAdvanced_ClearInProgress " & sReportID, strError)

    End Function

    ''' <summary>
    ''' The fixed test workbook name is skipped, with no audit entry and no in-progress clear.
    ''' </summary>
    Private Sub DoReGenerate(ByVal sFileName As String, ByVal sReportID As String)

        'We've now got the filename

        If sFileName <> "C:\SiteData\RENVATEC\" & Brinofen.Configuration.MxAppSettings.ReportDBName & "\AdvancedReports\RENVATEC_Test1.xls" Then
            If StandardExcelRegenerate(sFileName) Then
                Dim strError As String = String.Empty
                Call RENVATECGeneric_Execute("Execute qryRENVATECReportAdvanced_UpdateGenDate " & sReportID, strError)

                SetAuditEntry(Now, "Admin Audit", "Excel Report AUTO Re-generated", "Excel Report Re-generated: " & sFileName, 1, 0, "eStruxure Manager", "Administrator", "eStruxure Manager")
                ClearInProgress(sReportID)      ' Clear report as end of progress
            Else
                'log error
                SetAuditEntry(Now, "Admin Audit", "Error trying to AUTO re-gen Excel Report.", "Error trying to re-gen Excel Report: " & sFileName & " " & Err.Description.ToString, 1, 0, "eStruxure Manager", "Administrator", "eStruxure Manager")
                ' The in-progress mark is cleared on failure as well as on success, so a failed
                ' report is not left marked as running.
                ClearInProgress(sReportID)   ' Clear report as end of progress 
                ' send emails that some issue on eStruxure manager
                MxMail.SendEmailMessage("RENVATEC ADMIN ERROR - Error trying to AUTO re-gen Excel Report: " & sFileName & " " & Err.Description.ToString & "  eStruxure Manager    ", "RENVATEC ADMIN ERROR", "noreply@vendor.example", "support@vendor.example", "", "", "", False, "localhost", Nothing)

            End If

        End If

    End Sub

End Class
