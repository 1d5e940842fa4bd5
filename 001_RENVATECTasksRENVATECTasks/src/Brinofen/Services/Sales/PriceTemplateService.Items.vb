Namespace Global.Brinofen.Services.Sales
    ''' <summary>
    ''' Price templates (tbPriceTemplate, its items tbPriceTemplateItem): prices of sales items for
    ''' one store or all (EntityID NULL or 0) from StartDate to EndDate. Where several apply, the
    ''' latest start wins.
    ''' </summary>
    Partial Public Class PriceTemplateService
        ''' <summary>Sets each store sales item's price to its current template price.</summary>
        Public Shared Sub SetAllStoresPrice()
            ServicesDb.Execute("qryRENVATECPriceTemplate_SetAllStoresPrice", Nothing)
        End Sub

        ''' <summary>Sets each store sales item's till price to its current template price; a changed one is to be sent.</summary>
        Public Shared Sub SetAllPosPrice()
            ServicesDb.Execute("qryRENVATECPriceTemplate_SetAllPosPrice", Nothing)
        End Sub

        ''' <summary>Queues the till prices not yet sent for the stores' tills (tbPosPriceUpdate) and marks them sent.</summary>
        Public Shared Sub SendAllToPos()
            ServicesDb.Execute("qryRENVATECPriceTemplate_SendAllToPos", Nothing)
        End Sub

        ''' <summary>Deletes the templates that ended before today.</summary>
        Public Shared Sub RemoveExpiredPriceTemplates()
            ServicesDb.Execute("qryRENVATECPriceTemplate_RemoveExpired", Nothing)
        End Sub
    End Class
End Namespace
