Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class EntityZoneService
        ''' <summary>
        ''' Maps each row of the first table to an EntityZone with only EntityID and Entity set. An
        ''' empty result gives an empty list. CLng throws on a DBNull EntityID.
        ''' </summary>
        Public Shared Function ListEntityByZoneID(ByVal zoneID As Integer) As List(Of EntityZone)
            Return ServicesDb.Fill("qryRENVATECEntityZone_ListEntityByZoneID", Nothing, "@ZoneID", zoneID).Tables(0).Rows.Cast(Of DataRow)() _
                .Select(Function(r) New EntityZone With {.EntityID = CLng(r("EntityID")), .Entity = r("Entity").ToString()}).ToList()
        End Function
    End Class
End Namespace
