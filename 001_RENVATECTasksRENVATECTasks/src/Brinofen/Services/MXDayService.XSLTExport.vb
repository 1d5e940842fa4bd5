Namespace Global.Brinofen.Services
    Partial Public Class MXDayService
        ''' <summary>The period (StartDate, EndDate, CurrentDate) of the frequency that the trading day closes.</summary>
        Public Shared Function GetPeriodByTradingDayFrequency(ByVal posDayID As Long, ByVal frequency As String) As DataSet
            Return ServicesUtility.Fill("qryRENVATECDay_GetPeriodByTradingDayFrequency", "@POSDayID", posDayID, "@Frequency", frequency)
        End Function
    End Class
End Namespace
