Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The configuration settings, by name (tbConfiguration.ConfigurationKey).</summary>
    Public Enum ConfigurationEnum
        ''' <summary>The labour version of a store (Labour.LabourVersion).</summary>
        Version
    End Enum
End Namespace
