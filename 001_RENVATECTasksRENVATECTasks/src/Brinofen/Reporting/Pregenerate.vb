Imports System.IO
Imports Brinofen.BusinessObjects
Imports Brinofen.Configuration
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Reporting
    ''' <summary>Reports made ahead of time for stores, and the reports scheduled as action items.</summary>
    Public Class Pregenerate
        ''' <summary>
        ''' Writes each named report for the store over the day the timing names, as
        ''' ReportFilePath\&lt;entityID&gt;\&lt;report&gt;.pdf, replacing the previous one.
        ''' </summary>
        Public Shared Sub PreGenerateReportsForEntity(ByVal entityID As Long, ByVal timing As String, ByVal reportFileNames() As String)
            For Each reportFileName In reportFileNames
                Dim report = ReportFactory.CreateReport(reportFileName, "", False)
                SetStoreAndDay(report, entityID, timing)
                ReportUtility.Render(report, Path.Combine(MxAppSettings.ReportFilePath, entityID.ToString(), Path.GetFileNameWithoutExtension(reportFileName) & ".pdf"), "Server Manager")
            Next
        End Sub

        ''' <summary>Produces the item's report for its store and timing and mails it to the item's address.</summary>
        Public Shared Sub ProduceScheduledReport(ByVal item As ReportActionItem)
            Dim report = ReportFactory.CreateReport(item.ReportFileName, "", False)
            SetStoreAndDay(report, item.EntityID, item.ReportTiming)
            Dim file = ReportUtility.ProduceReport(report, "PDF", "Server Manager")
            MxMail.SendEmailMessage("Scheduled report attached.", item.Title, MxAppSettings.SmtpFrom, item.EMail, "", "", file, False, MxAppSettings.SmtpServer, Nothing)
        End Sub

        Private Shared Sub SetStoreAndDay(ByVal report As IMxReport, ByVal entityID As Long, ByVal timing As String)
            If timing <> "Yesterday" Then Throw New ArgumentException("Unknown report timing: " & timing)
            Dim day = Date.Today.AddDays(-1).ToString("yyyy-MM-dd")
            ReportUtility.SetParameterValue(report, ReportParameter.ParameterType.EntityID, entityID.ToString())
            ReportUtility.SetParameterValue(report, ReportParameter.ParameterType.StoreId, entityID.ToString())
            ReportUtility.SetParameterValue(report, ReportParameter.ParameterType.BeginDate, day)
            ReportUtility.SetParameterValue(report, ReportParameter.ParameterType.EndDate, day)
        End Sub
    End Class
End Namespace
