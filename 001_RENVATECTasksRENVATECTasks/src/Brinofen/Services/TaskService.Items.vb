Namespace Global.Brinofen.Services
    Partial Public Class TaskService
        ''' <summary>Sets the new-item flag of the store items introduced more than the days ago to the value.</summary>
        Public Shared Sub SetNewItemFlagBasedOnNoOfDays(ByVal noOfDays As Integer, ByVal newItem As Boolean)
            ServicesDb.Execute("qryRENVATECEntityItem_SetNewItemFlagByDays", Nothing, "@NoOfDays", noOfDays, "@NewItem", newItem)
        End Sub
    End Class
End Namespace
