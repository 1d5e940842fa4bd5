Namespace Global.Brinofen.BusinessObjects.AssetManagement
    ''' <summary>A store's asset (tbAsset) and the user who looks after it.</summary>
    Public Class Asset
        Public Property AssetID As Long
        Public Property EntityID As Long
        Public Property UserID As Long
    End Class

    ''' <summary>A work order logged against an asset (tbAssetWorkOrder).</summary>
    Public Class AssetWorkOrder
        Public Property AssetWorkOrderID As Long
        Public Property AssetID As Long
        Public Property ProblemDescription As String
        Public Property LoggedDate As Date
    End Class

    Public Class AssetWorkOrderList
        Inherits List(Of AssetWorkOrder)
    End Class
End Namespace
