Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>The entities' day rules (tbMxDayRule).</summary>
    Public Class MXDayRulesService
        Public Shared Function ListByRuleType(ByVal ruleType As MxDayRule.RuleType) As MxDayRuleList
            Dim rules As New MxDayRuleList
            ' The rule type is matched by its enum name through ToString, not its number, so
            ' renaming a member changes which rows match.
            For Each row As DataRow In ServicesDb.Query("qryRENVATECMxDayRule_ListByRuleType", Nothing, "@RuleType", ruleType.ToString()).Rows
                ' Row values are assigned without explicit conversion, relying on implicit
                ' conversion to each property's type.
                rules.Add(New MxDayRule With {.EntityID = row("EntityID"), .DayStartTime = row("DayStartTime"), .HoursDelayToPopulate = row("HoursDelayToPopulate")})
            Next
            Return rules
        End Function
    End Class
End Namespace
