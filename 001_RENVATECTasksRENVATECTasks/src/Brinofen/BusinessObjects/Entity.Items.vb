Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A store or other entity (tbEntity).</summary>
    Partial Public Class Entity
        ''' <summary>The store's time zone (a system time zone id); empty: the server's.</summary>
        Public Property TimeZoneID As String
        ''' <summary>The store's culture name (e.g. en-AU); empty: the server's.</summary>
        Public Property Culture As String
    End Class
End Namespace
