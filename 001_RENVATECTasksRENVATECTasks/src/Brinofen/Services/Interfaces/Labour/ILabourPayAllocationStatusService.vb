Imports Brinofen.BusinessObjects.Labour
Imports StructureMap

Namespace Global.Brinofen.Services.Interfaces.Labour
    ''' <summary>The stores' pay run states; IoC.Resolve gives Brinofen.Services.Labour.LabourPayAllocationStatusService.</summary>
    <PluginFamily()>
    Public Interface ILabourPayAllocationStatusService
        ''' <summary>Nothing when the store has no saved state.</summary>
        Function GetByEntityId(ByVal entityId As Long) As LabourPayAllocationStatus
        Sub Save(ByVal status As LabourPayAllocationStatus)
    End Interface
End Namespace
