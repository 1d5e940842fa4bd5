Imports Brinofen.Common.Domain

Namespace Global.Brinofen.BusinessObjects.Labour
    ''' <summary>A row of tbWorkedShift.</summary>
    Partial Public Class WorkedShift
        Implements IWorkedShift

        ''' <summary>
        ''' Nullable so an open shift can be held; NetPayHours needs both ends, e.g. 09:00 to 17:30
        ''' gives 8.5.
        ''' </summary>
        Public Property StartTime As Date? Implements IWorkedShift.StartTime
        Public Property EndTime As Date? Implements IWorkedShift.EndTime
        Public Property EntityId As Long? Implements IWorkedShift.EntityId
        Public Property SystemEmployeeId As Long? Implements IWorkedShift.SystemEmployeeId
        Public Property LabourDay As Date Implements IWorkedShift.LabourDay
        Public Property EmployeeName As String Implements IWorkedShift.EmployeeName
        ''' <summary>
        ''' Created with the shift and read-only, so callers fill or clear this one list but cannot
        ''' swap it for another.
        ''' </summary>
        Public ReadOnly Property ValidationResults As New List(Of ValidationResult) Implements IWorkedShift.ValidationResults
    End Class
End Namespace
