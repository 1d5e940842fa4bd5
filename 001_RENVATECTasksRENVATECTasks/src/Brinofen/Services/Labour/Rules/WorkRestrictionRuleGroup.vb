Imports Brinofen.BusinessObjects.BaseSystem.Rules
Imports Brinofen.BusinessObjects.Labour
Imports Brinofen.Common.Domain
Imports Brinofen.Common.Enums
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services.Labour.Rules
    ''' <summary>
    ''' A store's limits on the hours employees work (tbWorkRestrictionRule): the hours of one shift
    ''' (WorkRestriction_ShiftHours) and of one employee's day (WorkRestriction_WorkingHours).
    ''' </summary>
    Partial Public Class WorkRestrictionRuleGroup
        Inherits RuleGroup

        Public Class WorkRestrictionRule
            Public Property Criteria As ViolationCriteria
            ''' <summary>The most hours allowed.</summary>
            Public Property MaxValue As Decimal
            ''' <summary>The hours from which to warn before MaxValue is passed (0: none).</summary>
            Public Property Threshold As Decimal
        End Class

        Public ReadOnly Property Rules As New List(Of WorkRestrictionRule)
        ''' <summary>Set: the thresholds are checked too, and what breaks a rule is to be alerted.</summary>
        Public Property ApplyThreshold As Boolean

        Public Shared Function LoadByEntityId(ByVal entityId As Long) As WorkRestrictionRuleGroup
            Dim group As New WorkRestrictionRuleGroup
            For Each row As DataRow In ServicesDb.Query("qryRENVATECWorkRestrictionRule_ListByEntityID", Nothing, "@EntityID", entityId).Rows
                group.Rules.Add(New WorkRestrictionRule With {.Criteria = CType(CInt(row("Criteria")), ViolationCriteria), .MaxValue = CDec(row("MaxValue")),
                                .Threshold = If(row("Threshold") Is DBNull.Value, 0D, CDec(row("Threshold")))})
            Next
            Return group
        End Function

        ''' <summary>
        ''' Adds a result to the (last) shift that passes a limit: an error past MaxValue, else a
        ''' warning past the threshold. A shift still open counts up to the store's time now.
        ''' </summary>
        Public Sub Validate(ByVal shifts As IEnumerable(Of IWorkedShift))
            For Each rule In Rules.Where(Function(r) r.Criteria = ViolationCriteria.WorkRestriction_ShiftHours OrElse r.Criteria = ViolationCriteria.WorkRestriction_WorkingHours)
                Dim limit = If(ApplyThreshold AndAlso rule.Threshold > 0, rule.Threshold, rule.MaxValue)
                Dim groups = If(rule.Criteria = ViolationCriteria.WorkRestriction_WorkingHours,
                                shifts.GroupBy(Function(s) s.SystemEmployeeId).Select(Function(g) g.ToList()),
                                shifts.Select(Function(s) New List(Of IWorkedShift) From {s}))
                For Each group In groups
                    Dim hours = group.Sum(Function(s) CDec((If(s.EndTime, EntityService.GetLocalEntityTime(s.EntityId.Value)) - s.StartTime.Value).TotalHours))
                    If hours > limit Then
                        Dim shift = group.Last()
                        shift.ValidationResults.Add(New ValidationResult(If(hours > rule.MaxValue, ValidationResult.ResultType.Error, ValidationResult.ResultType.Warning),
                            String.Format("{0}: {1} {2:0.##} hours, limit {3:0.##} hours", shift.EmployeeName, EnumUtils(Of ViolationCriteria).GetDescription(rule.Criteria), hours, rule.MaxValue)) With
                            {.ViolationType = ViolationType.WorkRestriction, .ViolationCriteria = rule.Criteria, .ShowAlert = ApplyThreshold})
                    End If
                Next
            Next
        End Sub
    End Class
End Namespace
