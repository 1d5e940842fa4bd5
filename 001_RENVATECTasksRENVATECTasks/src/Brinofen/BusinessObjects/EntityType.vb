Namespace Global.Brinofen.BusinessObjects
    ''' <summary>tbEntity.EntityTypeID.</summary>
    Public Enum EntityType
        Store = 4
    End Enum
End Namespace
