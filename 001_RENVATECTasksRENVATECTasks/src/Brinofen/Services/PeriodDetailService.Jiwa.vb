Namespace Global.Brinofen.Services
    Partial Public Class PeriodDetailService
        ''' <summary>The periods overlapping the last two weeks: iPeriodBegin_dt, iPeriodEnd_dt.</summary>
        Public Shared Function GetPreviousTwoWeeks() As DataSet
            Return ListProcedure("qryMxPeriodDetail_GetPreviousTwoWeeks")
        End Function
    End Class
End Namespace
