Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class ConfigurationService
        ''' <summary>The entity's value of the key (tbConfiguration), else the value for all entities (EntityID 0), else "".</summary>
        Public Shared Function GetConfigurationString(ByVal key As ConfigurationEnum, ByVal entityId As Long) As String
            Return Convert.ToString(ServicesDb.Scalar("qryRENVATECConfiguration_GetValue", Nothing, "@ConfigurationKey", key.ToString(), "@EntityID", entityId))
        End Function
    End Class
End Namespace
