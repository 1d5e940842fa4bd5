Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        ''' <summary>The stores (entity type 4) that are not closed.</summary>
        Public Shared Function GetOpenStores() As SimpleEntityList
            Dim stores As New SimpleEntityList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECEntity_ListOpenStores", Nothing).Rows
                stores.Add(New SimpleEntity With {.EntityID = row("EntityID")})
            Next
            Return stores
        End Function

        ''' <summary>The time now in the entity's time zone (tbEntity.TimeZone), or the server's when it names none.</summary>
        Public Shared Function GetLocalEntityTime(ByVal entityId As Long) As Date
            Return If(ServicesDb.Scalar("qryRENVATECEntity_GetLocalTime", Nothing, "@EntityID", entityId), Date.Now)
        End Function
    End Class
End Namespace
