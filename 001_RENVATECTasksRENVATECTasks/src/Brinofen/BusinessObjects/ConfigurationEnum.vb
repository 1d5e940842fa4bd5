Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The configuration keys, kept in tbConfiguration under these names.</summary>
    Public Enum ConfigurationEnum
        ''' <summary>
        ''' Members take implicit values from 0 upward in declaration order, so
        ''' AutoMatchCopyInvoicetoOIRComments is 0 and Version is 16; rows are kept under these
        ''' names, so renaming a member changes which row it reads.
        ''' </summary>
        AutoMatchCopyInvoicetoOIRComments
        AutoMatchInvoiceDate
        AutoMatchLineItems
        Enable_Off_Price_LabourAnalysis
        InternalAutomatch
        LateEntityOrderRange
        MethodUser
        NewItemDays
        PendingOrderStatus
        PriceTolerancePercentage
        SortByInDays
        Store_ProcessPayAfterEntityCloses
        TasksDefaultUser
        TransfersAutoCancelHours
        TransfersAutoFinalAction
        TransfersAutoFinalActionHours
        Version
    End Enum
End Namespace
