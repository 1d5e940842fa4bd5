Imports Brinofen.BusinessObjects
Imports StructureMap

Namespace Global.Brinofen.Services.Interfaces
    ''' <summary>
    ''' StructureMap's PluginFamily attribute marks this interface for resolution by the container.
    ''' Its one member reads an integer configuration value for a given entity.
    ''' </summary>
    <PluginFamily>
    Public Interface IConfigurationService
        Function GetConfigurationInteger(ByVal key As ConfigurationEnum, ByVal entityID As Long) As Integer
    End Interface
End Namespace
