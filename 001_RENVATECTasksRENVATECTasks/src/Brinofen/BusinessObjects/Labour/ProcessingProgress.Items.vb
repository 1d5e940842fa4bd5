Namespace Global.Brinofen.BusinessObjects.Labour
    ''' <summary>Where a processing run is; a handler sets Cancel to stop it.</summary>
    Partial Public Class ProcessingProgress
        Public Property CurrentEntityId As Long
        Public Property LastEntityIdProcessed As Long
        Public Property ShiftsPerSecond As Double
        Public Property NumberShiftsProcessed As Integer
        Public Property Cancel As Boolean
    End Class
End Namespace
