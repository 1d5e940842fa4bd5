Namespace Global.Brinofen.BusinessObjects
    Partial Public Class MxCustomisation
        ''' <summary>The customisations (tbCustomisation, by name), each a number per store or for all (0).</summary>
        Public Enum CustomisationFunction
            InactiveItemMoveNumberOfDays
            NumberInactiveDaysCheckStateAgainstLastStockCount
            ClosingStockCalculationPeriod
        End Enum
    End Class
End Namespace
