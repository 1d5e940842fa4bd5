Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>The entities (tbEntity).</summary>
    Partial Public Class EntityService
        ''' <summary>Nothing when there is no such entity.</summary>
        Public Shared Function GetEntityByEntityID(ByVal entityId As Long) As Entity
            ' Uses qryRENVATECEntity_GetByID, which differs from the query in the overload that
            ' takes a transaction. Only EntityID and Entity are filled from this row. An empty
            ' result returns Nothing before any contact lookup runs.
            Dim table = ServicesDb.Query("qryRENVATECEntity_GetByID", Nothing, "@EntityID", entityId)
            If table.Rows.Count = 0 Then Return Nothing
            ' WithContact runs a second query to add the contact fields. If that query returns no
            ' rows, the contact fields stay unset.
            Return WithContact(New Entity With {.EntityID = entityId, .Entity = Convert.ToString(table.Rows(0)("Entity"))})
        End Function

        ''' <summary>Columns EntityID, Entity, EntityTypeID.</summary>
        Public Shared Function ListByEntityTypeID(ByVal entityTypeId As Integer) As DataSet
            ' Uses the shared ListEntities helper with onlineOnly False and returns its DataSet as
            ' is.
            Return ListEntities(entityTypeId, False)
        End Function

        Public Shared Function ListByOnlineEntityTypeID(ByVal entityTypeId As Integer) As SimpleEntityList
            ' Uses the same helper with onlineOnly True and passes its single table to the
            ' SimpleEntityList constructor.
            Return New SimpleEntityList(ListEntities(entityTypeId, True).Tables(0))
        End Function

        ''' <summary>
        ''' Wraps the query's table in a new DataSet, so Tables(0) is always that result. Both
        ''' public list methods above rely on that.
        ''' </summary>
        Private Shared Function ListEntities(ByVal entityTypeId As Integer, ByVal onlineOnly As Boolean) As DataSet
            Dim ds As New DataSet
            ds.Tables.Add(ServicesDb.Query("qryRENVATECEntity_List", Nothing, "@EntityTypeID", entityTypeId, "@OnlineOnly", onlineOnly))
            Return ds
        End Function
    End Class
End Namespace
