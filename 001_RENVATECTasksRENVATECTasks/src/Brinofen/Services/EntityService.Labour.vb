Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        ''' <summary>The entity's row of tbEntity (EntityID, Entity, Contact_Email).</summary>
        Public Shared Function GetByEntityID(ByVal entityId As Long, ByVal transaction As Object) As DataSet
            Dim data As New DataSet
            data.Tables.Add(ServicesDb.Query("qryRENVATECEntity_GetContactByEntityID", Nothing, "@EntityID", entityId))
            Return data
        End Function
    End Class

    Partial Public Class EntityZoneService
        ''' <summary>The entity's zone of that name; Nothing when the entity is in none.</summary>
        Public Shared Function GetEntityZone(ByVal entityId As Long, ByVal zone As String) As EntityZone
            Dim rows = ServicesDb.Query("qryRENVATECEntityZone_GetByZoneName", Nothing, "@EntityID", entityId, "@Zone", zone).Rows
            Return If(rows.Count = 0, Nothing, New EntityZone With {.EntityID = entityId, .Entity = Convert.ToString(rows(0)("Entity"))})
        End Function
    End Class


End Namespace
