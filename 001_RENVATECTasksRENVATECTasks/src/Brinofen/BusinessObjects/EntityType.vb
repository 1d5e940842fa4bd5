Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The kinds of entity (tbEntity.EntityTypeID).</summary>
    Public Enum EntityType
        RENVATECSite = 1
        Store = 4
    End Enum
End Namespace
