Namespace Global.Brinofen.Services
    ''' <summary>The rewards (loyalty) customer cards (tbLoyaltyCard).</summary>
    Public Class RewardsCustomerCardsService
        ''' <summary>Makes the new cards active from now.</summary>
        Public Shared Sub InitialiseNewCards()
            ServicesDb.Query("qryRENVATECLoyaltyCard_InitialiseNew", Nothing)
        End Sub
    End Class
End Namespace
