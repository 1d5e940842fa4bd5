Imports Brinofen.BusinessObjects.BaseSystem.Rules
Imports Brinofen.Services.Labour.Rules

Namespace Global.Brinofen.Services.BaseSystem.Rules
    Partial Public Class RuleService
        ''' <summary>The entity's rule group of type T in the module (tbLabourRule); Nothing when it has none.</summary>
        Public Shared Function LoadRuleGroupByEntityId(Of T As RuleGroup)(ByVal moduleId As RuleModule, ByVal entityId As Long, ByVal transaction As Object) As T
            ' The list is built fresh on every call from the entity's rule rows.
            Dim groups As New RuleGroupList
            ' Only the labour module yields groups; any other module leaves the list empty for
            ' FindByType.
            If moduleId = RuleModule.Labour Then
                For Each r As DataRow In ServicesDb.Query("qryRENVATECLabourRule_GetByEntityID", Nothing, "@EntityID", entityId).Rows
                    ' A null MaxShiftLength or OvertimeAlertThreshold skips that group, so a row
                    ' yields none, one or both. A null WeeklyOTThreshold stays Nothing rather than
                    ' 0.
                    If r("MaxShiftLength") IsNot DBNull.Value Then groups.Add(New ShiftLengthRuleGroup With {.MaxShiftLength = CInt(r("MaxShiftLength"))})
                    If r("OvertimeAlertThreshold") IsNot DBNull.Value Then groups.Add(New PayRuleGroup With {.EntityId = entityId, .OvertimeAlertThreshold = CDec(r("OvertimeAlertThreshold")),
                        .WeeklyOTThreshold = If(r("WeeklyOTThreshold") Is DBNull.Value, Nothing, CType(CDbl(r("WeeklyOTThreshold")), Double?))})
                Next
            End If
            ' When several groups of type T exist, which one comes back is up to FindByType.
            Return groups.FindByType(Of T)()
        End Function
    End Class
End Namespace
