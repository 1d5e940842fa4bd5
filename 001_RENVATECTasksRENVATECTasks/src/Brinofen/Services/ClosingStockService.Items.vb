Namespace Global.Brinofen.Services
    Partial Public Class ClosingStockService
        ''' <summary>
        ''' Writes the store's closing stock (tbClosingStock) for each day of the range, replacing
        ''' what was there: per item, the last count before the day's end plus the adjustments
        ''' since, valued at the item's unit cost.
        ''' </summary>
        Public Shared Sub GenerateClosingStockForDateRange(ByVal entityID As Long, ByVal fromDate As Date, ByVal toDate As Date)
            ServicesDb.Execute("qryRENVATECClosingStock_GenerateForDateRange", Nothing, "@EntityID", entityID, "@FromDate", fromDate, "@ToDate", toDate)
        End Sub
    End Class
End Namespace
