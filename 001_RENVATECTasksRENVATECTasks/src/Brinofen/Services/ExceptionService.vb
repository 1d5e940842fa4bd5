Imports RENVATEC.Generic

Namespace Global.Brinofen.Services
    Public Class ExceptionService
        ''' <summary>The exception definitions that notify head office or the stores (table "tbException"), or Nothing.</summary>
        Public Shared Function ListForReportGeneration() As DataSet
            Dim ds As DataSet = Nothing, sError As String = ""
            Return If(RENVATECGeneric_ListAll("EXEC qryRENVATECException_ListForReportGeneration", "tbException", ds, sError), ds, Nothing)
        End Function
    End Class
End Namespace
