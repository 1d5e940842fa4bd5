Imports RENVATEC.Utilities
Imports StructureMap

Namespace Global.Brinofen.Services.Loyalty.Interfaces
    ''' <summary>Loyalty transactions: their points go onto the cards.</summary>
    <PluginFamily()>
    Public Interface ILoyaltyTaskManager
        Sub ProcessTransactions(ByVal currentDate As Date, ByVal taskController As ITaskController)
    End Interface

    ''' <summary>Benefits bought with the cards' points.</summary>
    <PluginFamily()>
    Public Interface IBenefitService
        Sub IssueBenefits(ByVal currentDate As Date, ByVal taskController As ITaskController)
    End Interface

    ''' <summary>Benefits handed on from a replaced card to the card that replaced it.</summary>
    <PluginFamily()>
    Public Interface ICustomerBenefitTransferService
        Sub TransferBenefits(ByVal currentDate As Date, ByVal taskController As ITaskController)
    End Interface

    <PluginFamily()>
    Public Interface ILoyaltyCardService
        Sub ExpireCards(ByVal currentDate As Date, ByVal taskController As ITaskController)
    End Interface

    <PluginFamily()>
    Public Interface ILoyaltyEmailService
        Sub SendBenefitEmails(ByVal currentDate As Date, ByVal taskController As ITaskController)
    End Interface
End Namespace
