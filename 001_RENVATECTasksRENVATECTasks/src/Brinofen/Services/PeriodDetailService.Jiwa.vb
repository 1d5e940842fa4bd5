Namespace Global.Brinofen.Services
    Partial Public Class PeriodDetailService
        ''' <summary>The periods overlapping the last two weeks: iPeriodBegin_dt, iPeriodEnd_dt.</summary>
        Public Shared Function GetPreviousTwoWeeks() As DataSet
            Return ServicesDb.Fill("qryMxPeriodDetail_GetPreviousTwoWeeks", Nothing)
        End Function
    End Class
End Namespace
