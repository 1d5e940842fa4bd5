Imports RENVATEC.Utilities

Namespace Global.Brinofen.BusinessObjects
    ''' <summary>
    ''' One recipient of a notice type (tbAutoNotification): the type's mail for EntityID, or for
    ''' every entity when EntityID is 0, goes to EmailAddress.
    ''' </summary>
    Partial Public Class AutoNotification
        Public Property AutoNotificationID As Integer
        ''' <summary>
        ''' An enum property can hold any Integer, including one that no member names, so code that
        ''' branches on it needs a case for other values.
        ''' </summary>
        Public Property NoticeType As AutoNotificationType
        Public Property EntityID As Long
        Public Property EmailAddress As String

        ''' <summary>The kinds of notice; the number is tbAutoNotification.NoticeTypeID.</summary>
        Public Enum AutoNotificationType
            ''' <summary>
            ''' A new AutoNotification has NoticeType 0, which is this member, until it is set.
            ''' </summary>
            undefined = 0
            ''' <summary>
            ''' Only members 1 through 9 carry EnumDescription text; the members from 10 on carry
            ''' none.
            ''' </summary>
            <EnumDescription("Live Link Awake Warning")> LiveLinkAwakeWarning = 1
            <EnumDescription("Live Link Awake Error")> LiveLinkAwakeError = 2
            <EnumDescription("Polling Latest Data Delay Warning")> PollingLatestDataDelayWarning = 3
            <EnumDescription("Polling Latest Data Delay Error")> PollingLatestDataDelayError = 4
            <EnumDescription("Polling Delay Warning")> PollingDelayWarning = 5
            <EnumDescription("Polling Delay Error")> PollingDelayError = 6
            ''' <summary>
            ''' Warnings and errors pair up through 8: each odd value is a warning and the even
            ''' value after it is the matching error, as with 7 and 8.
            ''' </summary>
            <EnumDescription("Task Summary Warning")> TaskSummaryWarning = 7
            <EnumDescription("Task Summary Error")> TaskSummaryError = 8
            <EnumDescription("System Controller Monitor Summary")> SystemControllerMonitorSummary = 9
            ''' <summary>
            ''' Every value is written out, so the numbers stay tied to NoticeTypeID even if the
            ''' members are reordered.
            ''' </summary>
            Leases_Upcoming_Option_Expiration_Date = 10
            Contracts_Upcoming_Option_Expiration = 11
            MF_Tax_Invoice = 12
            Exception = 13
            GeneralNotification = 14
            ScheduledOrdersReport = 15
            ORDER_TO_VENDOR_ACKNOWLEDGED = 16
            PRICE_UPDATE_ACKNOWLEDGED_SYSCO = 17
            RemoveUnusedItems = 18
            TransferCanceled = 19
            TransferReceived = 20
            UnacknowledgedTransfers = 21
            LabourComplianceAlert = 22
            EmployeeOvertimeAlert = 23
            UnapprovedWorkOrderLevel1Alert = 24
            UnapprovedWorkOrderLevel2Alert = 25
            LabourScheduleNotConfirmed = 26
        End Enum
    End Class

    ''' <summary>
    ''' Adds nothing to List(Of AutoNotification), so its entries may repeat a NoticeType or an
    ''' EntityID.
    ''' </summary>
    Public Class AutoNotificationList
        Inherits List(Of AutoNotification)
    End Class
End Namespace
