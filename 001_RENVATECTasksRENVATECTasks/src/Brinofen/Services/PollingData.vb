Namespace Global.Brinofen.Services
    ''' <summary>Runs the polling part's procedures (Database/50_Polling.sql) on the main database.</summary>
    Friend Module PollingData
        ''' <summary>The procedure's rows; its values are given as name, value pairs ("@EntityID", 5, ...).</summary>
        Friend Function Procedure(ByVal name As String, ParamArray nameValues() As Object) As DataTable
            Return NotificationData.Query(name, nameValues)
        End Function

        ''' <summary>The first value of the procedure's first row, or Nothing when it gives none.</summary>
        Friend Function ProcedureValue(ByVal name As String, ParamArray nameValues() As Object) As Object
            Dim table = Procedure(name, nameValues)
            Return If(table.Rows.Count = 0 OrElse table.Columns.Count = 0 OrElse table.Rows(0).IsNull(0), Nothing, table.Rows(0)(0))
        End Function
    End Module
End Namespace
