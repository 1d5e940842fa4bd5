Namespace Global.Brinofen.Services
    ''' <summary>The XSLT export profiles (XSLT manager): what is pending, their parameters and scripts.</summary>
    Partial Public Class XSLTService
        Public Enum ExportStatus
            Success
            Failed
        End Enum

        Public Shared Function ListAllPendingExports() As DataSet
            Return ServicesUtility.Fill("qryRENVATECXSLTManager_ListPendingExports")
        End Function

        Public Shared Function ListAllDetailsByXSLTManagerID(ByVal xsltManagerID As Long) As DataSet
            Return ServicesUtility.Fill("qryRENVATECXSLTManagerDetail_ListByXSLTManagerID", "@XSLTManagerID", xsltManagerID)
        End Function

        Public Shared Function ListAllScriptsByXSLTManagerID(ByVal xsltManagerID As Long) As DataSet
            Return ServicesUtility.Fill("qryRENVATECXSLTManagerScript_ListByXSLTManagerID", "@XSLTManagerID", xsltManagerID)
        End Function
    End Class
End Namespace
