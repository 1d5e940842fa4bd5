Imports Brinofen.BusinessObjects
Imports StructureMap

Namespace Global.Brinofen.Services
    <Pluggable("Default")>
    Partial Public Class ConfigurationService
        Implements Interfaces.IConfigurationService

        ''' <summary>
        ''' This is a private interface implementation. Through it, callers resolved by
        ''' StructureMap's Default plug-in reach the shared GetConfigurationInteger.
        ''' </summary>
        Private Function ConfigurationInteger(ByVal key As ConfigurationEnum, ByVal entityID As Long) As Integer Implements Interfaces.IConfigurationService.GetConfigurationInteger
            Return GetConfigurationInteger(key, entityID)
        End Function
    End Class
End Namespace
