Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        ''' <summary>One row: CloseTime, the store's close on that day (the day's end when it has no trading hours then).</summary>
        Public Shared Function GetEntityTradingTimesByDay(ByVal entityID As Long, ByVal day As Date) As DataSet
            Return ServicesDb.Fill("qryRENVATECEntity_GetTradingTimesByDay", Nothing, "@EntityID", entityID, "@Day", day)
        End Function

        ''' <summary>The entity with its contact's name, phone, fax and mail.</summary>
        Friend Shared Function WithContact(ByVal entity As Entity) As Entity
            Dim rows = ServicesDb.Query("qryRENVATECEntity_GetContact", Nothing, "@EntityID", entity.EntityID).Rows
            If rows.Count > 0 Then
                entity.FirstName = Convert.ToString(rows(0)("FirstName"))
                entity.LastName = Convert.ToString(rows(0)("LastName"))
                entity.Telephone = Convert.ToString(rows(0)("Telephone"))
                entity.Fax = Convert.ToString(rows(0)("Fax"))
                entity.Contact_Email = Convert.ToString(rows(0)("Contact_Email"))
            End If
            Return entity
        End Function
    End Class
End Namespace
