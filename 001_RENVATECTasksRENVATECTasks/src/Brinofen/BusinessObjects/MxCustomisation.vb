Namespace Global.Brinofen.BusinessObjects
    Partial Public Class MxCustomisation
        ''' <summary>The customisations, kept in tbCustomisation under these names.</summary>
        Public Enum CustomisationFunction
            ''' <summary>
            ''' Implicit values from 0 upward in declaration order (ClosingStockCalculationPeriod 0,
            ''' TaskPollingMaxRunTime 8); rows are kept under these names, so renaming a member
            ''' changes which one it reads.
            ''' </summary>
            ClosingStockCalculationPeriod
            DaysToForecast
            InactiveItemMoveNumberOfDays
            MessageQueueMaximumNumberQueues
            NumberInactiveDaysCheckStateAgainstLastStockCount
            PendingOrderNotificationAdvance
            RegenerateDaysAndShiftsRangeForEntity
            SchedOrderPurgeOnAgeDays
            TaskPollingMaxRunTime
        End Enum
    End Class
End Namespace
