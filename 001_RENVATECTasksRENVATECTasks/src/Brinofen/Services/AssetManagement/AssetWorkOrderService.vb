Imports Brinofen.BusinessObjects.AssetManagement

Namespace Global.Brinofen.Services.AssetManagement
    Public Class AssetWorkOrderService
        ''' <summary>The work orders still waiting for approval that were logged more than days ago.</summary>
        Public Shared Function GetUnapprovedWorkOrders(ByVal days As Integer) As AssetWorkOrderList
            Dim list As New AssetWorkOrderList
            list.AddRange(ServicesDb.Query("qryRENVATECAssetWorkOrder_ListUnapproved", Nothing, "@Days", days).Rows.Cast(Of DataRow).Select(
                Function(r) New AssetWorkOrder With {.AssetWorkOrderID = CLng(r("AssetWorkOrderID")), .AssetID = CLng(r("AssetID")),
                    .ProblemDescription = Convert.ToString(r("ProblemDescription")), .LoggedDate = CDate(r("LoggedDate"))}))
            Return list
        End Function

        ''' <summary>Approves and closes the work orders still waiting for approval that were logged more than days ago.</summary>
        Public Shared Sub AutoCloseWorkOrders(ByVal days As Integer)
            ServicesDb.Execute("qryRENVATECAssetWorkOrder_AutoClose", Nothing, "@Days", days)
        End Sub
    End Class

    Public Class AssetService
        Public Shared Function GetById(ByVal assetId As Long) As Asset
            Dim row = ServicesDb.Query("qryRENVATECAsset_GetByID", Nothing, "@AssetID", assetId).Rows(0)
            Return New Asset With {.AssetID = assetId, .EntityID = CLng(row("EntityID")), .UserID = CLng(row("UserID"))}
        End Function
    End Class
End Namespace
