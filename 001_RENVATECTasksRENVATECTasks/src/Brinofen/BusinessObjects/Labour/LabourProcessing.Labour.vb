Namespace Global.Brinofen.BusinessObjects.Labour
    ''' <summary>The labour days a pay run covers.</summary>
    Public Class LabourProcessingOptions
        Public Property SelectedStartDate As Date
        Public Property SelectedEndDate As Date
    End Class

    ''' <summary>A store's pay run state (tbLabourPayAllocationStatus): 0 idle, 1 running; ProcessTime when a run last ended.</summary>
    Public Class LabourPayAllocationStatus
        Public Property EntityId As Long
        Public Property PayAllocationStatus As Integer
        Public Property ProcessTime As Date
    End Class

    ''' <summary>An employee (tbEmployee) and the jobs they hold.</summary>
    Public Class Employee
        Public Property SystemEmployeeId As Long?
        Public Property FullName As String
        Public Property PayRate As Decimal
        Public ReadOnly Property Jobs As New List(Of EmployeeJob)
    End Class

    Public Class EmployeeJob
        Public Property LabourJob As LabourJob
    End Class

    ''' <summary>A job (tbLabourJob); ExcludePay marks a salaried (manager) job.</summary>
    Public Class LabourJob
        Public Property LabourJobID As Integer
        Public Property ExcludePay As Boolean
    End Class

    ''' <summary>A shift an employee is rostered for (tbScheduledShift).</summary>
    Public Class ScheduledShift
        Public Property LabourDay As Date
        Public Property StartTime As Date
        Public Property EndTime As Date
    End Class

    Public Interface IWorkedShiftList
        Inherits IList(Of IWorkedShift)
    End Interface

    Public Class WorkedShiftList
        Inherits List(Of IWorkedShift)
        Implements IWorkedShiftList
    End Class

    Partial Public Class WorkedShift
        Public Property WorkedShiftId As Long
        Public Property Active As Boolean Implements IWorkedShift.Active
        Public Property ScheduledStartTime As Date? Implements IWorkedShift.ScheduledStartTime
        Public Property ScheduledEndTime As Date? Implements IWorkedShift.ScheduledEndTime

        Public ReadOnly Property Employee As Employee Implements IWorkedShift.Employee
            Get
                Return New Employee With {.SystemEmployeeId = SystemEmployeeId, .FullName = EmployeeName}
            End Get
        End Property

        ''' <summary>The hours from clock-on to clock-off; Nothing while the shift is open.</summary>
        Public ReadOnly Property NetPayHours As Double? Implements IWorkedShift.NetPayHours
            Get
                If StartTime.HasValue AndAlso EndTime.HasValue Then Return (EndTime.Value - StartTime.Value).TotalHours
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
