Imports Brinofen.BusinessObjects
Imports StructureMap

Namespace Global.Brinofen.Services
    <Pluggable("Default")>
    Partial Public Class ConfigurationService
        Implements Interfaces.IConfigurationService

        ''' <summary>The store's value of the setting (else that for all stores); 0 when there is none.</summary>
        Public Function GetConfigurationInteger(ByVal key As ConfigurationEnum, ByVal entityID As Long) As Integer Implements Interfaces.IConfigurationService.GetConfigurationInteger
            Return CInt(If(PollingData.ProcedureValue("qryRENVATECConfiguration_Get", "@ConfigurationKey", key.ToString(), "@EntityID", CInt(entityID)), 0))
        End Function
    End Class
End Namespace
