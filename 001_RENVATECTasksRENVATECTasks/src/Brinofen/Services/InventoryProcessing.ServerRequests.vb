Namespace Global.Brinofen.Services
    Partial Public Class InventoryProcessing
        ''' <summary>
        ''' Sets every on-hand quantity and value of the store to nought, keeping what each item held
        ''' (tbInventoryAdjustment) with the date, user, comment and reason given.
        ''' </summary>
        Public Shared Sub ClearOnHandValuesForAStore(ByVal entityID As Long, ByVal clearDate As Date, ByVal userID As Long, ByVal userName As String,
                                                     ByVal comment As String, ByVal reasonID As Long)
            ServicesDb.Fill("qryRENVATECInventory_ClearOnHandValuesForAStore", Nothing, "@EntityID", entityID, "@ClearDate", clearDate, "@UserID", userID,
                                 "@UserName", userName, "@Comment", comment, "@ReasonID", reasonID)
        End Sub
    End Class
End Namespace
