Namespace Global.Brinofen.BusinessObjects.BaseSystem.Rules
    ''' <summary>The part of the system a rule set belongs to.</summary>
    Public Enum RuleModule
        Labour = 1
    End Enum
End Namespace
