Imports Brinofen.Common.Domain

Namespace Global.Brinofen.BusinessObjects.Labour
    ''' <summary>A shift an employee attended; EndTime is Nothing while the employee is clocked on.</summary>
    Public Interface IWorkedShift
        Property StartTime As Date?
        Property EndTime As Date?
        Property EntityId As Long?
        Property SystemEmployeeId As Long?
        Property LabourDay As Date
        ReadOnly Property EmployeeName As String
        ''' <summary>What the last validation of rules found.</summary>
        ReadOnly Property ValidationResults As List(Of ValidationResult)
        Property Active As Boolean
        Property ScheduledStartTime As Date?
        Property ScheduledEndTime As Date?
        ReadOnly Property Employee As Employee
        ReadOnly Property NetPayHours As Double?
    End Interface
End Namespace
