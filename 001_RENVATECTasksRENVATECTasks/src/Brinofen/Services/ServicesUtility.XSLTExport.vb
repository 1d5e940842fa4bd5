Namespace Global.Brinofen.Services
    Partial Public Class ServicesUtility
        Public Shared Function DataSetHasRows(ByVal ds As DataSet) As Boolean
            Return ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0
        End Function

        ''' <summary>The first row of the first table, or Nothing.</summary>
        Public Shared Function GetFirstRow(ByVal ds As DataSet) As DataRow
            Return If(DataSetHasRows(ds), ds.Tables(0).Rows(0), Nothing)
        End Function
    End Class
End Namespace
