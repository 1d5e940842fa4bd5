Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class EntityLocationService
        ''' <summary>
        ''' Builds one EntityLocation per row that qryRENVATECEntityLocation_ListByEntity returns,
        ''' in the order the query returns them. An entity with no locations gives an empty list,
        ''' not Nothing.
        ''' </summary>
        Public Shared Function ListByEntity(ByVal entityID As Long) As EntityLocationList
            Dim list As New EntityLocationList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECEntityLocation_ListByEntity", Nothing, "@EntityID", entityID).Rows
                ' EntityID comes from the argument, not the row. Location goes through ToString,
                ' so a DBNull location becomes an empty string.
                list.Add(New EntityLocation With {.EntityLocationID = row("EntityLocationID"), .EntityID = entityID, .Location = row("Location").ToString()})
            Next
            Return list
        End Function
    End Class
End Namespace
