Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects
Imports RENVATEC.Generic

Namespace Global.Brinofen.Services
    ''' <summary>Supply (purchase) orders: one a vendor, made from a store's sales order.</summary>
    Public Class TransactionSupplyOrderService
        ''' <summary>The order of that number, or Nothing.</summary>
        Public Shared Function GetSupplyOrder(ByVal transactionNum As Long, Optional ByVal transaction As SqlTransaction = Nothing) As TransactionSupplyOrder
            ' Calls List with 0 for the sales order ID. FirstOrDefault gives Nothing when no row
            ' matches, and the optional transaction lets the read run inside a caller's open
            ' transaction.
            Return List(transactionNum, 0, transaction).FirstOrDefault()
        End Function

        ''' <summary>
        ''' Calls List with 0 for the transaction number and no transaction, so the sales order ID
        ''' is the only filter given.
        ''' </summary>
        Public Shared Function ListBySalesOrderID(ByVal salesOrderID As Long) As List(Of TransactionSupplyOrder)
            Return List(0, salesOrderID, Nothing)
        End Function

        ''' <summary>
        ''' Makes a supply order, due dateDue, for each vendor of the sales order that has none yet;
        ''' with emailOrders each is mailed to its vendor. False when none is made.
        ''' </summary>
        Public Shared Function CreateSupplyOrders(ByVal entityID As Long, ByVal salesOrderID As Long, ByVal dateDue As Date, ByVal createdBy As String, ByVal emailOrders As Boolean) As Boolean
            ' The procedure returns one row for each order it made. Column 0 of each row is later
            ' passed on as the order to mail, and the row count decides the result.
            Dim made = ServicesDb.Query("qryRENVATECTransactionSupplyOrder_CreateFromSalesOrder", Nothing, "@EntityID", entityID, "@TransactionSalesOrderID", salesOrderID,
                                     "@RequiredDate", dateDue, "@CreatedBy", createdBy).Rows
            If emailOrders Then
                For Each row As DataRow In made
                    ' Each order is mailed with the sales order ID and the row's first column as
                    ' text, createdBy in two arguments and the site name of entityID. An exception
                    ' here leaves the loop after the orders already exist, so later ones go
                    ' unmailed.
                    RENVATECOrder.cls_RENVATEC_Order.EMailPurchaseOrder(salesOrderID.ToString(), row(0).ToString(), createdBy, SiteIdentityService.GetSiteName(entityID), createdBy, "0", "")
                Next
            End If
            ' True whenever the procedure returned at least one row, whether or not mailing was
            ' asked for.
            Return made.Count > 0
        End Function

        ''' <summary>A vendor whose orders are received only once it has sent a shipping notice.</summary>
        Public Shared Function IsReceiveWithShippingNoticeOnlyVendor(ByVal vendorCode As String) As Boolean
            Dim rows = ServicesDb.Query("qryRENVATECVendor_GetByVendorCode", Nothing, "@VendorCode", vendorCode).Rows
            ' An unknown vendor code returns no row and so gives False. When a row is found, its
            ' flag column must be non-null for CBool.
            Return rows.Count > 0 AndAlso CBool(rows(0)("ReceiveWithShippingNoticeOnly"))
        End Function

        ''' <summary>
        ''' Shared reader behind GetSupplyOrder and ListBySalesOrderID; each caller sets one filter
        ''' and passes 0 for the other. Nullable columns get fallbacks: VendorID 0,
        ''' TransactionSalesOrderID Long.MinValue, both dates Date.MinValue and sYourReference
        ''' Nothing. sStatus and the three integer columns are read without a null check.
        ''' </summary>
        Private Shared Function List(ByVal transactionNum As Long, ByVal salesOrderID As Long, ByVal transaction As SqlTransaction) As List(Of TransactionSupplyOrder)
            Return ServicesDb.Query("qryRENVATECTransactionSupplyOrder_List", transaction, "@iTransaction_num", transactionNum, "@TransactionSalesOrderID", salesOrderID).Rows.
                Cast(Of DataRow).Select(Function(r) New TransactionSupplyOrder With {.iTransaction_num = CLng(r("iTransaction_num")), .EntityID = CLng(r("EntityID")),
                    .VendorID = MxDataUtility.LongValue(r("VendorID"), 0), .TransactionSalesOrderID = MxDataUtility.LongValue(r("TransactionSalesOrderID"), Long.MinValue),
                    .sVendor_cd = MxDataUtility.StringValue(r("sVendor_cd")), .sVendor_nm = MxDataUtility.StringValue(r("sVendor_nm")), .sStatus = CStr(r("sStatus")),
                    .sYourReference = MxDataUtility.StringValue(r("sYourReference"), Nothing), .iEntry_dt = If(IsDBNull(r("iEntry_dt")), Date.MinValue, CDate(r("iEntry_dt"))),
                    .iRequired_dt = If(IsDBNull(r("iRequired_dt")), Date.MinValue, CDate(r("iRequired_dt"))), .DistributionAuthorised = CInt(r("DistributionAuthorised")),
                    .DistributionGoodsDispatched = CInt(r("DistributionGoodsDispatched")), .ExtendScheduleReceiveDateByHour = CInt(r("ExtendScheduleReceiveDateByHour"))}).ToList()
        End Function
    End Class

    Public Class TransactionSalesOrderDetailService
        ''' <summary>The quantity of all the sales order's lines.</summary>
        Public Shared Function GetTotalOrderQty(ByVal salesOrderID As Long) As Decimal
            ' Reads the first cell of the first row. The query must return a row with a non-null
            ' value there, or the indexing or CDec throws.
            Return CDec(ServicesDb.Query("qryRENVATECTransactionSalesOrderDetail_GetTotalOrderQty", Nothing, "@TransactionSalesOrderID", salesOrderID).Rows(0)(0))
        End Function
    End Class

    Public Class ItemQtyService
        ''' <summary>Sets each store item's quantity on order from the open supply orders (entityID 0: every store).</summary>
        Public Shared Sub UpdateFromSupplyOrderDetail(ByVal entityID As Long)
            ' Runs the update procedure outside any transaction; whatever rows it returns are
            ' ignored.
            ServicesDb.Query("qryRENVATECItemQty_UpdateFromSupplyOrderDetail", Nothing, "@EntityID", entityID)
        End Sub
    End Class

    Public Class ReferenceDataService
        Public Shared Function GetVendorName(ByVal vendorID As Long) As String
            ' The null-conditional gives an empty string when GetVendorByVendorID returns Nothing
            ' for an unknown ID.
            Return If(VendorService.GetVendorByVendorID(vendorID)?.VendorName, "")
        End Function

        Public Shared Function GetOrderClassText(ByVal orderClassID As Integer) As String
            Dim rows = ServicesDb.Query("qryRENVATECOrderClass_GetByID", Nothing, "@OrderClassID", orderClassID).Rows
            ' An unknown class ID yields an empty string instead of an exception; otherwise the
            ' first column of the first row is the text.
            Return If(rows.Count = 0, "", CStr(rows(0)(0)))
        End Function
    End Class
End Namespace
