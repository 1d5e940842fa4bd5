' Runs the DCA export over a date range and/or the BPOS export for a trading day, as the flags
' select. Shared post-processing runs once when either export was selected.
Imports Brinofen.Common
Imports Brinofen.Configuration
Imports RENVATEC.Generic

Public Class TaskSAP : Inherits Task

    Public DCAExport As Boolean
    Public BPOSExport As Boolean

    Public PostingDate As String
    Public ExportStartDate As String
    Public ExportEndDate As String
    Public TradingDay As String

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

            Dim sPostingDateString As String

            sPostingDateString = String.Empty
            ' CDate parses with the current culture, and a parseable value becomes yyyyMMdd
            ' digits. An unparseable or empty value leaves an empty string, and that string is
            ' still passed on.
            Try
                sPostingDateString = Format(CDate(PostingDate), "yyyyMMdd")
            Catch
                sPostingDateString = String.Empty
            End Try

            If DCAExport Then
                ' Both range ends must be non-empty, otherwise the DCA export is skipped silently.
                If (ExportStartDate = "" Or ExportEndDate = "") = False Then
                    SetStatusMsg("Exporting DCA")
                    RENVATEC.Generic.mod_SAP_Export.ProcessSAPExport_DCA(ExportStartDate, ExportEndDate, sPostingDateString)
                    RENVATEC.Generic.mod_SAP_Export.ProcessSAP_2_Export_DCA(ExportStartDate, ExportEndDate, sPostingDateString)

                End If
            End If

            If BPOSExport Then
                SetStatusMsg("Exporting BPOS")
                ' Str gives a non-negative number a leading space, so 5 is passed as " 5".
                RENVATEC.Generic.mod_SAP_Export.ProcessSAPExportForMannedBPOSSites(Str(ValCInt(TradingDay)))
            End If

            If DCAExport Or BPOSExport Then
                RENVATEC.Generic.mod_SAP_Export.PostProcessSAPExportFiles()
            End If

        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

End Class
