Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        ''' <summary>
        ''' ServicesUtility.GetFirstRow picks one row out of the filled DataSet, so the caller gets
        ''' a DataRow rather than an Entity object.
        ''' </summary>
        Public Shared Function GetByEntityID_Row(ByVal entityID As Long) As DataRow
            Return ServicesUtility.GetFirstRow(ServicesDb.Fill("qryMxEntity_GetByEntityID", Nothing, "@EntityID", entityID))
        End Function

        Public Shared Function ListByEntityTypeID(ByVal entityType As BusinessObjects.EntityType) As DataSet
            Return ServicesDb.Fill("qryMxEntity_ListByEntityTypeID", Nothing, "@EntityTypeID", CInt(entityType))
        End Function

        Public Shared Function ListByCountry(ByVal country As String) As DataSet
            Return ServicesDb.Fill("qryMxEntity_ListByCountry", Nothing, "@Country", country)
        End Function
    End Class
End Namespace
