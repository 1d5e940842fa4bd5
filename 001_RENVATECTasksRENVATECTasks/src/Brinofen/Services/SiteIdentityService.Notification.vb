Namespace Global.Brinofen.Services
    ''' <summary>The site's name for an entity (tbSiteIdentity); "" when none is set.</summary>
    Partial Public Class SiteIdentityService
        Public Shared Function GetSiteName(ByVal entityId As Long) As String
            Return SiteIdentityColumn(entityId, "SiteName")
        End Function

        Public Shared Function GetSiteShortName(ByVal entityId As Long) As String
            Return SiteIdentityColumn(entityId, "SiteShortName")
        End Function

        ''' <summary>
        ''' Both getters run the same query on every call, with nothing cached. Only the first row
        ''' is read, and CStr requires the column to be non-NULL.
        ''' </summary>
        Private Shared Function SiteIdentityColumn(ByVal entityId As Long, ByVal column As String) As String
            Dim table = ServicesDb.Query("qryRENVATECSiteIdentity_GetByEntityID", Nothing, "@EntityID", entityId)
            Return If(table.Rows.Count = 0, "", CStr(table.Rows(0)(column)))
        End Function
    End Class
End Namespace
