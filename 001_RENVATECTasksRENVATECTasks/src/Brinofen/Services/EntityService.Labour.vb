Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        ''' <summary>The entity's row of tbEntity (EntityID, Entity, Contact_Email).</summary>
        Public Shared Function GetByEntityID(ByVal entityId As Long, ByVal transaction As Object) As DataSet
            Dim data As New DataSet
            data.Tables.Add(NotificationData.Query("qryRENVATECEntity_GetContactByEntityID", "@EntityID", entityId))
            Return data
        End Function
    End Class

    Partial Public Class EntityZoneService
        ''' <summary>The entity's zone of that name; Nothing when the entity is in none.</summary>
        Public Shared Function GetEntityZone(ByVal entityId As Long, ByVal zone As String) As EntityZone
            Dim rows = NotificationData.Query("qryRENVATECEntityZone_GetByZoneName", "@EntityID", entityId, "@Zone", zone).Rows
            Return If(rows.Count = 0, Nothing, New EntityZone With {.EntityID = entityId, .Entity = Convert.ToString(rows(0)("Entity"))})
        End Function
    End Class

    Partial Public Class ConfigurationService
        ''' <summary>True when the key's value for the entity (else for all entities) is 1 or True.</summary>
        Public Shared Function GetConfigurationBoolean(ByVal key As ConfigurationEnum, ByVal entityId As Long) As Boolean
            Dim value = GetConfigurationString(key, entityId).Trim()
            Return value = "1" OrElse String.Equals(value, "True", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Partial Public Class MXDayService
        ''' <summary>The start and end of the entity's trading day on the calendar day.</summary>
        Public Shared Sub GetForCalendarDay(ByVal entityId As Long, ByVal calendarDay As Date, ByRef startTime As DateTime, ByRef endTime As DateTime, ByVal transaction As Object)
            GetForCalendarDayRange(entityId, calendarDay, calendarDay, startTime, endTime)
        End Sub
    End Class
End Namespace
