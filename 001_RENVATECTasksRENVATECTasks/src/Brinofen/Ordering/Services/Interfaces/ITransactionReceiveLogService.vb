Imports StructureMap
Imports Brinofen.Ordering.BusinessObjects

Namespace Global.Brinofen.Ordering.Services.Interfaces
    ''' <summary>The receive log; IoC gives TransactionReceiveLogService.</summary>
    <PluginFamily()>
    Public Interface ITransactionReceiveLogService
        ''' <summary>The latest receipt of the vendor code's item at the store, or Nothing.</summary>
        Function GetLatestReceivedByVendorEntityItem(ByVal vendorID As Long, ByVal entityID As Long, ByVal itemID As Long, ByVal vendorCode As String) As TransactionReceiveLog
    End Interface
End Namespace
