Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The configuration keys (tbConfiguration, by name), each a value per store or for all (0).</summary>
    Public Enum ConfigurationEnum
        SortByInDays
        NewItemDays
    End Enum
End Namespace
