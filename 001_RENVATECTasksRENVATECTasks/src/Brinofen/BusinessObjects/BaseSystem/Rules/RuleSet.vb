Namespace Global.Brinofen.BusinessObjects.BaseSystem.Rules
    ''' <summary>The rules of one module for one entity, in groups.</summary>
    Partial Public Class RuleSet
        Public ReadOnly Property RuleGroups As New RuleGroupList
    End Class

    ''' <summary>A group of rules of one kind.</summary>
    Partial Public MustInherit Class RuleGroup
    End Class

    Partial Public Class RuleGroupList
        Inherits List(Of RuleGroup)

        ''' <summary>The first group of type T; Nothing when there is none.</summary>
        Public Function FindByType(Of T As RuleGroup)() As T
            Return OfType(Of T)().FirstOrDefault()
        End Function
    End Class
End Namespace
