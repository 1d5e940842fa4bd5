Imports StructureMap

Namespace Global.Brinofen.Services.Interfaces.Labour
    ''' <summary>The stores' rosters; IoC.Resolve gives Brinofen.Services.Labour.ResourceScheduleService.</summary>
    <PluginFamily()>
    Public Interface IResourceScheduleService
        ''' <summary>Mails each labour store whose roster for the coming week is not confirmed.</summary>
        Sub NotifyStoresWithNoConfirmedSchedule()
    End Interface
End Namespace
