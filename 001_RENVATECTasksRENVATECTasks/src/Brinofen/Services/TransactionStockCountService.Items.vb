Imports System.Data.SqlClient

Namespace Global.Brinofen.Services
    ''' <summary>The store's stock counts of an item (tbTransactionStockCount) on or after a date.</summary>
    Partial Public Class TransactionStockCountService
        Public Shared Function NonZeroCountExists(ByVal entityID As Long, ByVal itemID As Long, ByVal countedFrom As Date, Optional ByVal transaction As SqlTransaction = Nothing) As Boolean
            ' Each check runs the procedure once, so calling both checks queries twice. Any
            ' positive NonZeroCounts gives True.
            Return CountsSince(entityID, itemID, countedFrom, transaction)("NonZeroCounts") > 0
        End Function

        Public Shared Function ZeroCountExists(ByVal entityID As Long, ByVal itemID As Long, ByVal countedFrom As Date, Optional ByVal transaction As SqlTransaction = Nothing) As Boolean
            ' This is True when at least one zero count is recorded from countedFrom on.
            Return CountsSince(entityID, itemID, countedFrom, transaction)("ZeroCounts") > 0
        End Function

        Private Shared Function CountsSince(ByVal entityID As Long, ByVal itemID As Long, ByVal countedFrom As Date, ByVal transaction As SqlTransaction) As DataRow
            ' Passing the caller's transaction makes the query run inside it, so it sees rows
            ' written earlier in that transaction. Rows(0) throws IndexOutOfRangeException if the
            ' procedure returns no row.
            Return ServicesDb.Query("qryRENVATECTransactionStockCount_CountsSince", transaction, "@EntityID", entityID, "@ItemID", itemID, "@CountDate", countedFrom).Rows(0)
        End Function
    End Class
End Namespace
