Namespace Global.Brinofen.Services
    Partial Public Class EntityLocationItemService
        ''' <summary>
        ''' Numbers the location's travel path again from 1: the items imported into it within the
        ''' last days come last, in description order; the others keep their order before them.
        ''' </summary>
        Public Shared Sub UpdateTravelPathSort(ByVal entityID As Long, ByVal entityLocationID As Long, ByVal days As Byte)
            ServicesDb.Execute("qryRENVATECEntityLocationItem_UpdateTravelPathSort", Nothing, "@EntityID", entityID, "@EntityLocationID", entityLocationID, "@Days", CInt(days))
        End Sub
    End Class
End Namespace
