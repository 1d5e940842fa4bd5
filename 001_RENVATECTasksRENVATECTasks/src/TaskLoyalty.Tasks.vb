Partial Public Class TaskLoyalty
    ''' <summary>
    ''' The loyalty steps in order, each for today: transactions to points, points to benefits,
    ''' benefits of replaced cards handed on, expired cards, benefit e-mails. A cancel stops it
    ''' between steps.
    ''' </summary>
    Private Sub RunLoyaltyTasks()
        Dim steps As LoyaltyTask() = {
            New LoyaltyTask(AddressOf LoyaltyTaskManager.ProcessTransactions, "Processing loyalty transactions"),
            New LoyaltyTask(AddressOf BenefitService.IssueBenefits, "Issuing benefits"),
            New LoyaltyTask(AddressOf CustomerBenefitTransferService.TransferBenefits, "Transferring benefits of replaced cards"),
            New LoyaltyTask(AddressOf LoyaltyCardService.ExpireCards, "Expiring cards"),
            New LoyaltyTask(AddressOf LoyaltyEmailService.SendBenefitEmails, "Sending benefit e-mails")}
        For Each loyaltyStep In steps
            If Cancelled Then Return
            SetStatusMsg(loyaltyStep.Title)
            loyaltyStep.Execute(Date.Today, Me)
        Next
    End Sub
End Class
