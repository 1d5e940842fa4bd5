Namespace Global.Brinofen.BusinessObjects.Labour
    ''' <summary>A store's labour version: TimePunches keeps time punches and tips; any other, attendance.</summary>
    Public Enum LabourVersion
        TimePunches = 2
    End Enum
End Namespace
