Imports Brinofen.BusinessObjects.Labour
Imports StructureMap

Namespace Global.Brinofen.Services.Interfaces.Labour
    ''' <summary>Labour days; IoC.Resolve gives Brinofen.Services.Labour.LabourDayService.</summary>
    <PluginFamily()>
    Public Interface ILabourDayService
        ''' <summary>The labour day of the entity that the given time on its clock falls in.</summary>
        Function GetLabourDayForCalendarDay(ByVal entityId As Long, ByVal calendarTime As Date) As LabourDay
    End Interface
End Namespace
