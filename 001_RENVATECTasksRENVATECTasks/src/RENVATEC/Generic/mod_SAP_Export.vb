Imports System.IO
Imports Brinofen.Configuration
Imports Brinofen.Services

Namespace Global.RENVATEC.Generic
    ''' <summary>
    ''' The SAP export of polled sales (tbPolledData by cost centre and poll item): files of
    ''' "|"-separated lines written to SAPExportDir\Pending, then handed to SAPExportDir.
    ''' </summary>
    Public Module mod_SAP_Export
        ''' <summary>DCA_start_end.txt: posting date, day, cost centre, poll item, quantity, amount, per day of the range.</summary>
        Public Sub ProcessSAPExport_DCA(ByVal startDate As String, ByVal endDate As String, ByVal postingDate As String)
            WriteSales("DCA", startDate, endDate, postingDate, True, False)
        End Sub

        ''' <summary>DCA2_start_end.txt: posting date, first and last day, cost centre, poll item, quantity, amount, over the range.</summary>
        Public Sub ProcessSAP_2_Export_DCA(ByVal startDate As String, ByVal endDate As String, ByVal postingDate As String)
            WriteSales("DCA2", startDate, endDate, postingDate, False, False)
        End Sub

        ''' <summary>BPOS_day_day.txt: the manned BPOS sites' lines of the trading day, tradingDay days before today.</summary>
        Public Sub ProcessSAPExportForMannedBPOSSites(ByVal tradingDay As String)
            Dim day = Date.Today.AddDays(-ValCInt(tradingDay)).ToString("yyyy-MM-dd")
            WriteSales("BPOS", day, day, "", True, True)
        End Sub

        ''' <summary>Hands each finished file from Pending to the export folder, replacing one of the same name.</summary>
        Public Sub PostProcessSAPExportFiles()
            For Each pending In Directory.GetFiles(Path.Combine(MxAppSettings.SAPExportDir, "Pending"))
                Dim target = Path.Combine(MxAppSettings.SAPExportDir, Path.GetFileName(pending))
                File.Delete(target)
                File.Move(pending, target)
            Next
        End Sub

        ''' <summary>The lines of one export; with no posting date each line posts on its day (the last day over a range).</summary>
        Private Sub WriteSales(ByVal kind As String, ByVal startDate As String, ByVal endDate As String, ByVal postingDate As String, ByVal byDay As Boolean, ByVal mannedBPOSOnly As Boolean)
            Dim first = CDate(startDate), last = CDate(endDate)
            Dim lines As New List(Of String)
            For Each row As DataRow In ServicesDb.Query("qryRENVATECSAPExport_ListSales", Nothing, "@StartDate", first, "@EndDate", last, "@ByDay", byDay, "@MannedBPOSOnly", mannedBPOSOnly).Rows
                Dim days = If(byDay, Format(row("BusinessDate"), "yyyyMMdd"), Format(first, "yyyyMMdd") & "|" & Format(last, "yyyyMMdd"))
                Dim posting = If(postingDate <> "", postingDate, If(byDay, Format(row("BusinessDate"), "yyyyMMdd"), Format(last, "yyyyMMdd")))
                lines.Add(String.Join("|", posting, days, row("CostCentre"), row("PollItem"),
                                      CDec(row("Quantity")).ToString("0.####", Globalization.CultureInfo.InvariantCulture), CDec(row("Amount")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)))
            Next
            Dim folder = Directory.CreateDirectory(Path.Combine(MxAppSettings.SAPExportDir, "Pending")).FullName
            File.WriteAllLines(Path.Combine(folder, String.Format("{0}_{1:yyyyMMdd}_{2:yyyyMMdd}.txt", kind, first, last)), lines)
        End Sub
    End Module
End Namespace
