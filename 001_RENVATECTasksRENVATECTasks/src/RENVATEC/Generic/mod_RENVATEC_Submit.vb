Namespace Global.RENVATEC.Generic
    Public Module mod_RENVATEC_Submit
        ''' <summary>
        ''' Submits a store's weekly return: its sales from sStartDate to sEndDate (tbPolledData)
        ''' become its head-office billing row for the fiscal year and period, ready to invoice.
        ''' </summary>
        Public Sub SubmitEntityForWeek(ByVal sEntityID As String, ByVal sFiscalYear As String, ByVal sStartDate As String, ByVal sEndDate As String, ByVal sPeriodNo As String)
            Brinofen.Services.ServicesDb.Execute("qryRENVATECTransactionHOBilling_Submit", Nothing, "@EntityID", CLng(sEntityID), "@FiscalYear", sFiscalYear, "@StartDate", CDate(sStartDate), "@EndDate", CDate(sEndDate), "@PeriodNo", CInt(sPeriodNo))
        End Sub
    End Module
End Namespace
