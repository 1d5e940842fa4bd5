Namespace Global.Brinofen.Services
    Partial Public Class SiteIdentityService
        ''' <summary>The site's own name (the identity kept for every entity).</summary>
        Public Shared Function GetSiteName() As String
            Return GetSiteName(Long.MinValue)
        End Function
    End Class
End Namespace
