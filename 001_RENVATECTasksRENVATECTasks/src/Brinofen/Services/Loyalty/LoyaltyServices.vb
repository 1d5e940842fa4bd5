Imports System.Net.Mail
Imports Brinofen.Configuration
Imports Brinofen.Services.Loyalty.Interfaces
Imports RENVATEC.Utilities
Imports StructureMap

Namespace Global.Brinofen.Services.Loyalty
    ''' <summary>Adds the points of the unprocessed loyalty transactions up to the day to their active cards.</summary>
    <Pluggable("Default")>
    Public Class LoyaltyTaskManager
        Implements ILoyaltyTaskManager
        Public Sub ProcessTransactions(ByVal currentDate As Date, ByVal taskController As ITaskController) Implements ILoyaltyTaskManager.ProcessTransactions
            ServicesDb.Query("qryRENVATECLoyalty_ProcessTransactions", Nothing, "@CurrentDate", currentDate.Date)
        End Sub
    End Class

    ''' <summary>Gives each active card the dearest benefit its points pay for, valid for the benefit's days.</summary>
    <Pluggable("Default")>
    Public Class BenefitService
        Implements IBenefitService
        Public Sub IssueBenefits(ByVal currentDate As Date, ByVal taskController As ITaskController) Implements IBenefitService.IssueBenefits
            ServicesDb.Query("qryRENVATECLoyalty_IssueBenefits", Nothing, "@CurrentDate", currentDate.Date)
        End Sub
    End Class

    ''' <summary>Moves the unredeemed, unexpired benefits of replaced cards to the cards that replaced them.</summary>
    <Pluggable("Default")>
    Public Class CustomerBenefitTransferService
        Implements ICustomerBenefitTransferService
        Public Sub TransferBenefits(ByVal currentDate As Date, ByVal taskController As ITaskController) Implements ICustomerBenefitTransferService.TransferBenefits
            ServicesDb.Query("qryRENVATECLoyalty_TransferBenefits", Nothing, "@CurrentDate", currentDate.Date)
        End Sub
    End Class

    ''' <summary>Active cards whose expiry date has passed become expired.</summary>
    <Pluggable("Default")>
    Public Class LoyaltyCardService
        Implements ILoyaltyCardService
        Public Sub ExpireCards(ByVal currentDate As Date, ByVal taskController As ITaskController) Implements ILoyaltyCardService.ExpireCards
            ServicesDb.Query("qryRENVATECLoyalty_ExpireCards", Nothing, "@CurrentDate", currentDate.Date)
        End Sub
    End Class

    ''' <summary>
    ''' Mails each customer about each new benefit, through the SMTP server of the SmtpServer and
    ''' SmtpPort settings, from LoyaltyEmailFrom; a benefit is mailed once.
    ''' </summary>
    <Pluggable("Default")>
    Public Class LoyaltyEmailService
        Implements ILoyaltyEmailService
        Public Sub SendBenefitEmails(ByVal currentDate As Date, ByVal taskController As ITaskController) Implements ILoyaltyEmailService.SendBenefitEmails
            Using smtp As New SmtpClient(MxAppSettings.SmtpServer, MxAppSettings.SmtpPort)
                For Each row As DataRow In ServicesDb.Query("qryRENVATECLoyalty_ListBenefitsToEmail", Nothing).Rows
                    If taskController.IsCancelled() Then Return
                    smtp.Send(MxAppSettings.LoyaltyEmailFrom, row("Email"), "Your new benefit",
                              String.Format("Dear {0},{1}your card {2} has a new benefit: {3}, valid until {4:dd-MMM-yyyy}.", row("CustomerName"), vbCrLf, row("CardNumber"), row("Benefit"), row("ExpiryDate")))
                    ServicesDb.Query("qryRENVATECLoyalty_SetBenefitEmailed", Nothing, "@CustomerBenefitID", row("CustomerBenefitID"))
                Next
            End Using
        End Sub
    End Class
End Namespace
