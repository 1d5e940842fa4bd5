Namespace Global.Brinofen.BusinessObjects
    Partial Public Class AuditItem
        ''' <summary>
        ''' Members take 0, 1, 2 and so on in the order they are declared, so System is 0 and
        ''' Purchasing is 5. Inserting a member renumbers every member after it.
        ''' </summary>
        Public Enum AuditCategory
            System
            Cost
            POSImport
            Orders
            Transfers
            Purchasing
        End Enum

        ''' <summary>
        ''' Likewise Task_Processing is 0 and InvoiceReconciliationUpdated is 11.
        ''' </summary>
        Public Enum AuditEvent
            Task_Processing
            Task_Error
            Remove_Unused_Item_Item_Inactive
            Remove_Unused_Item_VendorCode_Discontinued
            Update
            Generate
            GenerateFail
            EmailPurchaseOrder
            AutomaticOrderCreation
            AutomaticReceiveOrder
            TransferOpenAutoDeleted
            InvoiceReconciliationUpdated
        End Enum
    End Class
End Namespace
