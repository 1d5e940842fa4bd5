Namespace Global.Brinofen.BusinessObjects
    Public Class MxCustomisation
        ''' <summary>The customisations, by name (tbCustomisation.CustomisationFunction).</summary>
        Public Enum CustomisationFunction
            ''' <summary>Minutes a polling queue task runs before it completes (0 or none: 30).</summary>
            TaskPollingMaxRunTime
        End Enum
    End Class
End Namespace
