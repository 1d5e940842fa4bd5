Namespace Global.Brinofen.BusinessObjects
    Partial Public Class TransactionSupplyOrder
        Public Property TransactionSupplyOrderID As Integer
        ''' <summary>
        ''' Created empty with each order, so details can be added without first assigning a list.
        ''' </summary>
        Public Property TransactionSupplyOrderDetail As New List(Of Brinofen.Ordering.BusinessObjects.Ordering.TransactionSupplyOrderDetail)
    End Class
End Namespace
