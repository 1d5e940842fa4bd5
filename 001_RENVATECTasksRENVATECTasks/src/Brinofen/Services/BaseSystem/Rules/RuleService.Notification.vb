Imports Brinofen.BusinessObjects.BaseSystem.Rules
Imports Brinofen.Services.Labour.Rules

Namespace Global.Brinofen.Services.BaseSystem.Rules
    ''' <summary>The rule sets of the entities.</summary>
    Partial Public Class RuleService
        ''' <summary>The entity's rule set of the module (RuleModule); the labour set holds its work restrictions.</summary>
        Public Shared Function LoadByEntityId(ByVal moduleId As Integer, ByVal entityId As Long) As RuleSet
            Dim rules As New RuleSet
            If moduleId = RuleModule.Labour Then rules.RuleGroups.Add(WorkRestrictionRuleGroup.LoadByEntityId(entityId))
            Return rules
        End Function
    End Class
End Namespace
