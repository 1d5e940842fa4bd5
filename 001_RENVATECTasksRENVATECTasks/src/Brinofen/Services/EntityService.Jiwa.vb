Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        Public Shared Function GetByEntityID_Row(ByVal entityID As Long) As DataRow
            Return ServicesUtility.GetFirstRow(ListProcedure("qryMxEntity_GetByEntityID", "@EntityID", entityID))
        End Function

        Public Shared Function ListByEntityTypeID(ByVal entityType As BusinessObjects.EntityType) As DataSet
            Return ListProcedure("qryMxEntity_ListByEntityTypeID", "@EntityTypeID", CInt(entityType))
        End Function

        Public Shared Function ListByCountry(ByVal country As String) As DataSet
            Return ListProcedure("qryMxEntity_ListByCountry", "@Country", country)
        End Function
    End Class
End Namespace
