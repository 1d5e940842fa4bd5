Imports Brinofen.BusinessObjects.Labour

Namespace Global.Brinofen.Services.Labour
    ''' <summary>The shifts employees worked (tbWorkedShift).</summary>
    Partial Public Class WorkedShiftService
        ''' <summary>The attended shifts (with a start time) of the entity's labour day.</summary>
        Public Shared Function GetAttendanceForDay(ByVal entityId As Long, ByVal labourDay As Date) As IList(Of IWorkedShift)
            ' The time part of labourDay is dropped. A null StartTime throws in CDate, so the
            ' query is relied on for attended shifts only; a null EndTime stays null, and
            ' WorkRestrictionRuleGroup.Validate counts such a shift up to the store's time now.
            ' WorkedShiftId and Active are not set here.
            Return ServicesDb.Query("qryRENVATECWorkedShift_GetAttendanceForDay", Nothing, "@EntityID", entityId, "@LabourDay", labourDay.Date).Rows.Cast(Of DataRow).
                Select(Function(r) CType(New WorkedShift With {.EntityId = CLng(r("EntityID")), .SystemEmployeeId = CLng(r("SystemEmployeeID")),
                    .EmployeeName = CStr(r("EmployeeName")), .LabourDay = CDate(r("LabourDay")), .StartTime = CDate(r("StartTime")),
                    .EndTime = If(r("EndTime") Is DBNull.Value, Nothing, CType(r("EndTime"), Date?))}, IWorkedShift)).ToList()
        End Function
    End Class
End Namespace
