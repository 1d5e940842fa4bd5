Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        ''' <summary>The store with that number; 0 when there is none.</summary>
        Public Shared Function GetEntityIDByStoreNumber(ByVal storeNumber As String) As Long
            Return CLng(If(ServicesDb.Scalar("qryRENVATECEntity_GetByStoreNumber", Nothing, "@StoreNumber", storeNumber), 0))
        End Function
    End Class
End Namespace
