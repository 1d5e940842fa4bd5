Imports Brinofen.BusinessObjects.Labour
Imports Brinofen.Services.Interfaces.Labour
Imports StructureMap

Namespace Global.Brinofen.Services.Labour
    ''' <summary>A store's labour day starts at its tbEntity.LabourDayStartHour.</summary>
    <Pluggable("Default")>
    Partial Public Class LabourDayService
        Implements ILabourDayService

        Public Function GetLabourDayForCalendarDay(ByVal entityId As Long, ByVal calendarTime As Date) As LabourDay Implements ILabourDayService.GetLabourDayForCalendarDay
            ' The day is the first column of the first row the query answers; no row throws on
            ' Rows(0), and a null value throws in CDate.
            Dim day = CDate(ServicesDb.Query("qryRENVATECLabourDay_GetForCalendarDay", Nothing, "@EntityID", entityId, "@CalendarTime", calendarTime).Rows(0)(0))
            ' Only EntityId and Date are set on the LabourDay.
            Return New LabourDay With {.EntityId = entityId, .Date = day}
        End Function
    End Class
End Namespace
