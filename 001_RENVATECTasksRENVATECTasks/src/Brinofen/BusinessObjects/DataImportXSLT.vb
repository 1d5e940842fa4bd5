Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A stylesheet an XML import source goes through (in list order) before its rows are read.</summary>
    Public Class DataImportXSLT
        Public Property TaskNameId As Integer
        Public Property XSLT As String
    End Class
End Namespace
