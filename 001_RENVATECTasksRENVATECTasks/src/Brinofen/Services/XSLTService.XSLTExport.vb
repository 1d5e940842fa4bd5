Imports System.IO
Imports System.Xml
Imports Brinofen.BusinessObjects
Imports RENVATEC.Generic
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services
    ''' <summary>The XSLT export profiles (XSLT manager): what is pending, their parameters and scripts, and the export tasks that run them.</summary>
    Partial Public Class XSLTService
        Public Enum ExportStatus
            Success
            Failed
        End Enum

        ''' <summary>
        ''' The trading days (POSDayID, CalendarDay) without a successful export of each active profile
        ''' (XSLTManagerID, StoredProcedure, FileName, Frequency) for the stores (EntityID, StoreNumber) of
        ''' its zone; or, given a store and a profile, of those two alone.
        ''' </summary>
        Public Shared Function ListAllPendingExports(Optional ByVal entityID As Long? = Nothing, Optional ByVal xsltManagerID As Long? = Nothing, Optional ByVal currentDay As Boolean = False) As DataSet
            Return ServicesDb.Fill("qryRENVATECXSLTManager_ListPendingExports", Nothing, "@EntityID", entityID, "@XSLTManagerID", xsltManagerID, "@CurrentDay", currentDay)
        End Function

        Public Shared Function ListAllDetailsByXSLTManagerID(ByVal xsltManagerID As Long) As DataSet
            Return ServicesDb.Fill("qryRENVATECXSLTManagerDetail_ListByXSLTManagerID", Nothing, "@XSLTManagerID", xsltManagerID)
        End Function

        Public Shared Function ListAllScriptsByXSLTManagerID(ByVal xsltManagerID As Long) As DataSet
            Return ServicesDb.Fill("qryRENVATECXSLTManagerScript_ListByXSLTManagerID", Nothing, "@XSLTManagerID", xsltManagerID)
        End Function

        ''' <summary>
        ''' Runs an export task's profiles for each store over its pending trading days (the latest
        ''' only, unless ExportMissingDays; today's as well with ExportCurrentDay), kept to exportDate, or
        ''' to startDate..endDate, when given. A day's period follows the profile's frequency; the
        ''' profile's procedure gets its parameters (@EntityID, @startDate, @endDate, @currentDate) and its
        ''' rows go through the profile's scripts into ExportDestination under the profile's file name
        ''' (PeriodEndDateInFilename adds _yyyyMMdd): no file for no rows unless CreateEmptyFiles, an
        ''' existing file kept unless OverwriteExistingFiles. Then the confirmation file of success or
        ''' error when asked, the status row when recordStatus, and with Compression each store's files
        ''' zipped into CompressionFileName.
        ''' </summary>
        Public Shared Sub ExecuteXSLTExport(ByVal task As XSLTExportTask, ByVal xsltManagerIds As List(Of Long), ByVal entityIds As List(Of Long), Optional ByVal exportDate As Date? = Nothing,
                                            Optional ByVal controller As ITaskController = Nothing, Optional ByVal recordStatus As Boolean = True, Optional ByVal startDate As Date? = Nothing, Optional ByVal endDate As Date? = Nothing)
            For Each entityID In entityIds
                Dim written As New List(Of String)
                Dim store As String = ""
                For Each xsltManagerID In xsltManagerIds
                    Dim days = ListAllPendingExports(entityID, xsltManagerID, task.ExportCurrentDay).Tables(0).Rows.Cast(Of DataRow)() _
                        .Where(Function(d) CDate(d("CalendarDay")) >= If(If(startDate, exportDate), Date.MinValue) AndAlso CDate(d("CalendarDay")) <= If(If(endDate, exportDate), Date.MaxValue)).ToList()
                    If Not task.ExportMissingDays Then days = days.Skip(days.Count - 1).ToList()
                    For Each pending In days
                        If controller IsNot Nothing AndAlso controller.IsCancelled() Then Exit Sub
                        store = pending("StoreNumber").ToString()
                        Directory.CreateDirectory(task.ExportDestination)
                        Dim status = ExportStatus.Success
                        Try
                            Dim period = ServicesUtility.GetFirstRow(MXDayService.GetPeriodByTradingDayFrequency(CLng(pending("POSDayID")), pending("Frequency").ToString()))
                            If period IsNot Nothing Then
                                Dim parameters = ListAllDetailsByXSLTManagerID(xsltManagerID).Tables(0).Rows.Cast(Of DataRow)().SelectMany(Function(p) {p("Name"), If(p("Name").ToString() = "@EntityID", entityID, period(p("Name").ToString().TrimStart("@"c)))})
                                Dim results = ServicesDb.Fill(pending("StoredProcedure").ToString(), Nothing, parameters.ToArray())
                                Dim name = Path.Combine(task.ExportDestination, ExportFileName(pending("FileName").ToString(), store, CDate(period("CurrentDate"))))
                                If task.PeriodEndDateInFilename Then name = Path.ChangeExtension(name, Nothing) & Format(CDate(period("EndDate")), "_yyyyMMdd") & Path.GetExtension(name)
                                If (results.Tables(0).Rows.Count > 0 OrElse task.CreateEmptyFiles) AndAlso (task.OverwriteExistingFiles OrElse Not File.Exists(name)) Then
                                    results.DataSetName = "Root" : results.Tables(0).TableName = "tbResults"
                                    Dim scripts As New Collection
                                    For Each script As DataRow In ListAllScriptsByXSLTManagerID(xsltManagerID).Tables(0).Rows
                                        scripts.Add(New XmlTextReader(New StringReader(script("Script").ToString())) With {.XmlResolver = Nothing})
                                    Next
                                    Using output As New StreamReader(cls_RENVATEC_XsltUtil.TransformToStream(scripts, New XmlDataDocument(results)))
                                        File.WriteAllText(name, output.ReadToEnd())
                                    End Using
                                    written.Add(name)
                                End If
                            End If
                        Catch ex As Exception
                            status = ExportStatus.Failed
                            If controller IsNot Nothing Then controller.SetStatusMsg(String.Format("XSLT export {0} of store {1} failed: {2}", xsltManagerID, entityID, ex.Message))
                        End Try
                        If recordStatus Then XSLTTradingDayExportStatusService.AddExportStatus(entityID, CDate(pending("CalendarDay")), xsltManagerID, status)
                        Dim confirmation = If(status = ExportStatus.Success, If(task.ConfirmationSuccess, task.ConfirmationSuccessFileName, ""), If(task.ConfirmationError, task.ConfirmationErrorFileName, ""))
                        If confirmation <> "" Then File.WriteAllText(Path.Combine(task.ExportDestination, ExportFileName(confirmation, store, CDate(pending("CalendarDay")))), "")
                    Next
                Next
                If task.Compression AndAlso written.Count > 0 Then
                    Using zip As New Ionic.Zip.ZipFile
                        zip.AddFiles(written, False, "")
                        zip.Save(Path.Combine(task.ExportDestination, ExportFileName(task.CompressionFileName, store, Date.Today)))
                    End Using
                    written.ForEach(AddressOf File.Delete)
                End If
            Next
        End Sub

        ''' <summary>A file name template with &lt;storeNum&gt; (five digits), &lt;m&gt; (month 1-9, A-C) and &lt;dd&gt; filled in.</summary>
        Private Shared Function ExportFileName(ByVal template As String, ByVal storeNumber As String, ByVal day As Date) As String
            Return template.Replace("<storeNum>", storeNumber.PadLeft(5, "0"c)).Replace("<m>", Hex(day.Month)).Replace("<dd>", day.ToString("dd"))
        End Function
    End Class
End Namespace
