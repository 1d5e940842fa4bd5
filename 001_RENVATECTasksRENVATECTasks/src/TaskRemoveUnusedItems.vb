' For every store entity, marks items as not in use and discontinues vendor codes when nothing has
' happened to them since a cut-off date, then sends one notification per store listing what
' changed. ProcessTask calls RemoveUnusedItems, which runs RemoveUnusedItemsByEntity once per
' store. Each of those calls has its own repeatable-read SQL transaction, which is rolled back on
' failure. For each in-use item, TransactionHasOccuredInDateRange picks a path: still-active items
' only have stale vendor codes discontinued, while inactive items are deactivated along with all
' their open vendor codes. The four message fields are shared state, reset per store, built up by
' the Create*Message methods and read by the audit and notification calls, so stores must be
' processed one at a time.
#Region "   Imports  "
Imports System.Data.SqlClient
Imports Brinofen.Common
Imports Brinofen.Common.IoC
Imports Brinofen.Services
Imports Brinofen.BusinessObjects
Imports Brinofen.Services.Interfaces
Imports Brinofen.Common.Data
Imports RENVATEC.Utilities
Imports Brinofen.Ordering.Services.Interfaces
Imports Brinofen.Ordering.BusinessObjects
Imports System.Globalization
#End Region

Public Class TaskRemoveUnusedItems
    Inherits Task

    ''' <summary>
    ''' Holds only the line for the most recently deactivated item. CreateInActiveMessage sets it
    ''' and DiscontinueEntityItem's audit call reads it straight after.
    ''' </summary>
    Private _auditMessage As String
    ''' <summary>
    ''' Collects the notification body for the current store's deactivated items. It gets a header
    ''' before the first item, then one line per item.
    ''' </summary>
    Private _autoNotifyMessage As String
    ''' <summary>
    ''' Vendor-code counterpart of _auditMessage, set by CreateDiscontinueMessage and read at once
    ''' by DiscontinueVendorEntityItem.
    ''' </summary>
    Private _veiAuditMessage As String
    ''' <summary>
    ''' Vendor-code counterpart of _autoNotifyMessage, with its own header added before the first
    ''' discontinued code of the store.
    ''' </summary>
    Private _veiAutoNotifyMessage As String

    ''' <summary>
    ''' Resolved on first use through the property below and cached for the life of the task object.
    ''' </summary>
    Private _transactionReceiveLogService As ITransactionReceiveLogService
    Private ReadOnly Property TransactionReceiveLogService() As ITransactionReceiveLogService
        Get
            If _transactionReceiveLogService Is Nothing Then
                _transactionReceiveLogService = Resolve(Of ITransactionReceiveLogService)()
            End If
            Return _transactionReceiveLogService
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' When another run holds the task, this exits, and the Finally block leaves the
            ' task in Err.
            If SetTaskRunning() = False Then Exit Sub

            RemoveUnusedItems()

            ' Success is audited even when some stores failed, because RemoveUnusedItemsByEntity
            ' catches and audits its own errors.
            AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.System, AuditItem.AuditEvent.Task_Processing, "Success", "Remove Unused Items.")))
        Catch ex As Exception
            AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.System, AuditItem.AuditEvent.Task_Error, "Fail", ex.ToString)))
        Finally
            ' SetTaskCompleted is skipped when the status is Err, leaving that status in place.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub RemoveUnusedItems()
        ' Only entities of the Store type are processed. A Nothing list means there is nothing to
        ' do.
        Dim entities As SimpleEntityList = EntityService.SimpleListByEntityTypeID(EntityType.Store)
        If entities Is Nothing Then Exit Sub

        For Each se As SimpleEntity In entities
            RemoveUnusedItemsByEntity(se.EntityID)
            ' Cancellation is checked between stores, after each store's transaction has already
            ' been committed or rolled back.
            CheckForCancel()
        Next
    End Sub

    Private Sub RemoveUnusedItemsByEntity(ByVal entityID As Long)
        ' The day count is a per-store customisation.
        Dim numberOfDaysInUse As Double = CustomisationService.GetCustomisation(MxCustomisation.CustomisationFunction.InactiveItemMoveNumberOfDays, entityID)
        ' Counts back from the store's local time. For example, 90 days at noon local time gives a
        ' cut-off at noon 90 days earlier, and activity must be strictly after it to count.
        Dim compareDate As Date = EntityService.GetLocalEntityTime(entityID).AddDays(-numberOfDaysInUse)
        Dim culture As CultureInfo = EntityService.GetEntityCulture(entityID)
        ' Short date pattern plus long time pattern, with a trailing space, from the store's
        ' culture. It is used with VB Format for the dates in audit and notification text.
        Dim dateFormat As String = String.Format("{0} {1} ", culture.DateTimeFormat.ShortDatePattern.ToString, culture.DateTimeFormat.LongTimePattern.ToString)
        ' Opened outside the Try, so if BeginTransaction throws, the exception reaches
        ' ProcessTask's Catch and no further stores are processed.
        Dim transaction As SqlTransaction = DataHelper.BeginTransaction("", IsolationLevel.RepeatableRead)

        Try
            ' Reset per store so that one store's notification never carries lines from the
            ' previous store.
            _auditMessage = ""
            _autoNotifyMessage = ""
            _veiAutoNotifyMessage = ""
            _veiAuditMessage = ""

            Dim entityItems As EntityItemList = EntityItemService.ListInUseByIntroDate(entityID, compareDate, transaction)
            If entityItems IsNot Nothing Then
                For Each ei As EntityItem In entityItems
                    ' Items with recent activity keep their in-use state and only have stale
                    ' vendor codes checked. The rest are deactivated along with every open vendor
                    ' code.
                    If TransactionHasOccuredInDateRange(ei, compareDate, transaction) Then
                        PurchaseHasOccuredForItem(ei, compareDate, transaction)
                    Else
                        DiscontinueEntityItem(ei, compareDate, transaction, dateFormat)
                        DiscontinueVendorEntityItems(ei, compareDate, transaction)
                    End If
                Next

                ' Sent inside the Try and before the commit, and only when the item list was not
                ' Nothing.
                SendAutoNotificationRemovedItems(entityID)
            End If

            AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.System, AuditItem.AuditEvent.Task_Processing, "Success", String.Format("Remove Unused Items Complete. EntityID: {0} Compare Date: {1}", entityID, Format(compareDate, dateFormat)))))
            DataHelper.CommitTransaction(transaction)
        Catch ex As Exception
            ' Undoes every deactivation and discontinuation made for this store, then audits the
            ' failure, and the loop moves on to the next store.
            DataHelper.RollbackTransaction(transaction)
            AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.System, AuditItem.AuditEvent.Task_Error, "Fail", String.Format("Remove Unused Items Failed. EntityID: {0} Error: {1} Compare Date: {2}", entityID, ex.ToString, Format(compareDate, dateFormat)))))
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when any of purchase, sale, transfer or stock-adjust dates is set (not
    ''' DATETIME_NULL) and later than compareDate. For example, a sale one day after the cut-off
    ''' keeps the item. Stock counts then decide, according to the customisation.
    ''' </summary>
    Private Function TransactionHasOccuredInDateRange(ByVal ei As EntityItem, ByVal compareDate As Date, ByVal transaction As SqlTransaction) As Boolean
        With ei
            If .LastPurchaseDate <> MxConstants.DATETIME_NULL AndAlso .LastPurchaseDate > compareDate Then Return True
            If .LastSalesDate <> MxConstants.DATETIME_NULL AndAlso .LastSalesDate > compareDate Then Return True
            If .LastTransferDate <> MxConstants.DATETIME_NULL AndAlso .LastTransferDate > compareDate Then Return True
            If .LastStockAdjustDate <> MxConstants.DATETIME_NULL AndAlso .LastStockAdjustDate > compareDate Then Return True

            ' With the customisation set to 1, the result is False only when a count exists, no
            ' non-zero count is found against compareDate, and a zero count is found.
            If CustomisationService.GetCustomisation(MxCustomisation.CustomisationFunction.NumberInactiveDaysCheckStateAgainstLastStockCount, .EntityID) = 1 Then
                'Check current state. Non Zero and no zero, item always will be listed in the stock count checkout screen
                'meaning that it was never counted at. Need to deactivate if before compare date
                If .LastStockCountDate = MxConstants.DATETIME_NULL Then Return True

                ' First NonZero. Move stock item
                If TransactionStockCountService.NonZeroCountExists(.EntityID, .ItemID, compareDate, transaction) Then Return True

                ' Second there was no zeroCount, if there is a Zero count the deactivation will be handled by ZeroStockService
                If Not TransactionStockCountService.ZeroCountExists(.EntityID, .ItemID, compareDate, transaction) Then Return True
            Else

                'Check if there was a stockCount and if it is After DeactivationCompareDate. Indicating this item is still in use. 
                If (.LastStockCountDate <> MxConstants.DATETIME_NULL) Then
                    ' Without the customisation, a stock count later than the cut-off keeps the
                    ' item in use, and a missing count has no effect.
                    If (.LastStockCountDate > compareDate) Then Return True
                End If
            End If
        End With
        ' False sends the caller to deactivate the item.
        Return False
    End Function
    ''' <summary>
    ''' For items still in use, discontinues each vendor code that has an introduction date before
    ''' the cut-off, is not yet discontinued, and whose last purchase is not after the cut-off.
    ''' Vendor codes with no introduction date are left alone.
    ''' </summary>
    Private Sub PurchaseHasOccuredForItem(ByVal ei As EntityItem, ByVal compareDate As Date, ByVal transaction As SqlTransaction)
        Dim theVendEntityItems As VendorEntityItemList = VendorEntityItemService.ListByEntityItemID(ei.EntityID, ei.ItemID, transaction)

        For Each vei As VendorEntityItem In theVendEntityItems
            If vei.IntroductionDate.HasValue Then
                If vei.IntroductionDate.Value < compareDate Then
                    If Not vei.DiscontinueDate.HasValue Then
                        'Daily Ordering Task only runs on working days since previous working day.
                        'If date is a holiday for the vendorEntityItem, price is not updated on the VendorEntityItem even though receive log is created.
                        'Create an Audit Record and discontinue vendor Entity Item
                        If Not vei.LastPurchaseDate.HasValue Then
                            ' When the vendor item has no LastPurchaseDate, the latest receive log
                            ' is the fallback. The lookup is not given the transaction.
                            Dim latestReceivedLog As TransactionReceiveLog = TransactionReceiveLogService.GetLatestReceivedByVendorEntityItem(vei.VendorID, vei.EntityID, vei.ItemID, vei.VendorCode)
                            If latestReceivedLog IsNot Nothing Then
                                ' Strictly earlier: a log received exactly at compareDate keeps
                                ' the code active.
                                If (compareDate > latestReceivedLog.ReceivedDate) Then
                                    AuditAdditionalInfo(vei, ei, compareDate, "No Purchase Has Occured For Vendor Item based on transaction receive log record. ")
                                    DiscontinueVendorEntityItem(vei, False, transaction)
                                End If

                                ' This runs whether or not the code was just discontinued,
                                ' copying the log's received date and costs onto the vendor
                                ' item.
                                VendorEntityItemService.UpdatePurchaseInfo(vei.VendorID, vei.EntityID, vei.ItemID, vei.VendorCode, latestReceivedLog.ReceivedDate, latestReceivedLog.InventoryUnitCost, latestReceivedLog.InventoryAmt, transaction)
                            Else
                                ' With no purchase date and no receive log, the code is
                                ' discontinued outright.
                                AuditAdditionalInfo(vei, ei, compareDate, "No Purchase Has Occured For Vendor Item. (No Receive Log found.)")
                                DiscontinueVendorEntityItem(vei, False, transaction)
                            End If
                        ElseIf compareDate > vei.LastPurchaseDate.Value Then
                            ' Same strict test against the vendor item's own LastPurchaseDate. An
                            ' equal date keeps the code.
                            AuditAdditionalInfo(vei, ei, compareDate, "No Purchase Has Occured For Vendor Item based on vendor entity item record.")
                            DiscontinueVendorEntityItem(vei, False, transaction)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' itemDeactivated is False from the purchase path and True when the whole item is being
    ''' deactivated. It only adds " | Item Deactivated" to the text. The discontinue date is the
    ''' store's current local time, not compareDate.
    ''' </summary>
    Private Sub DiscontinueVendorEntityItem(ByVal vei As VendorEntityItem, ByVal itemDeactivated As Boolean, ByVal transaction As SqlTransaction)
        With vei
            VendorEntityItemService.Discontinue(.VendorEntityItemID, EntityService.GetLocalEntityTime(.EntityID), transaction)
            ' Must run before the audit call below, because it sets _veiAuditMessage, which that
            ' call reads.
            CreateDiscontinueMessage(vei, itemDeactivated, transaction)
            AuditMessage(.EntityID, AuditItem.AuditEvent.Remove_Unused_Item_VendorCode_Discontinued, "Remove Unused Items - VendorCode Discontinued", _veiAuditMessage)
        End With
    End Sub

    ''' <summary>
    ''' Discontinues every open vendor code of a deactivated item, whatever its introduction or
    ''' purchase dates.
    ''' </summary>
    Private Sub DiscontinueVendorEntityItems(ByVal ei As EntityItem, ByVal compareDate As Date, ByVal transaction As SqlTransaction)
        With ei
            Dim theVendEntityItems As VendorEntityItemList = VendorEntityItemService.ListByEntityItemID(.EntityID, .ItemID, transaction)
            For Each vei As VendorEntityItem In theVendEntityItems
                If Not vei.DiscontinueDate.HasValue Then
                    ' Nothing is passed for the entity item, so the audit takes its IDs from the
                    ' vendor item.
                    AuditAdditionalInfo(vei, Nothing, compareDate, "Vendor Item Has Not Been Discontinued")
                    DiscontinueVendorEntityItem(vei, True, transaction)
                End If
            Next vei
        End With
    End Sub

    Private Sub DiscontinueEntityItem(ByVal ei As EntityItem, ByVal compareDate As Date, ByVal transaction As SqlTransaction, ByVal dateFormat As String)
        With ei
            ' Logged before InUse changes, so the audit records the item's state from before
            ' deactivation.
            AuditAdditionalInfo(Nothing, ei, compareDate, "Set Entity Item to Inactive")

            ' Changes the object passed in, which is then saved with the transaction.
            ei.InUse = False
            EntityItemService.UpdateByItemIDEntityID(ei, transaction)
            ' Builds _auditMessage, which the next line needs.
            CreateInActiveMessage(ei, transaction, dateFormat)
            AuditMessage(.EntityID, AuditItem.AuditEvent.Remove_Unused_Item_Item_Inactive, "Remove Unused Items - Item Inactive", _auditMessage)
        End With
    End Sub

    ''' <summary>
    ''' The entity ID is narrowed with CType to Integer, so an ID above Integer.MaxValue raises an
    ''' OverflowException.
    ''' </summary>
    Private Sub AuditMessage(ByVal entityID As Long, ByVal auditEvent As AuditItem.AuditEvent, ByVal title As String, ByVal message As String)
        AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.System, auditEvent, title, message, CType(entityID, Integer))))
    End Sub

    ''' <summary>
    ''' When both objects are given, the entity item's IDs win because they are assigned second.
    ''' When neither is given, both IDs are logged as 0. A Nothing nullable date formats as empty
    ''' text.
    ''' </summary>
    Private Sub AuditAdditionalInfo(ByVal vei As VendorEntityItem, ByVal ei As EntityItem, ByVal compareDate As Date, ByVal specificInfo As String)
        Dim message As New System.Text.StringBuilder
        message.AppendFormat("{0}. Compare date: {1:g} - ", specificInfo, compareDate)

        Dim entityID As Long = 0
        Dim itemID As Long = 0

        If vei IsNot Nothing Then
            entityID = vei.EntityID
            itemID = vei.ItemID
            message.AppendFormat("Vendor Entity Item details:  IntroductionDate: {0:G}, DiscontinueDate: {1:G}, LastPurchaseDate: {2:G} - ", vei.IntroductionDate, vei.DiscontinueDate, vei.LastPurchaseDate)
        End If

        If ei IsNot Nothing Then
            entityID = ei.EntityID
            itemID = ei.ItemID
            message.AppendFormat("Entity Item details: LastPurchaseDate: {0:G}, LastSalesDate: {1:G}, LastTransferDate: {2:G}, LastStockAdjustDate: {3:G}, LastStockCountDate: {4:G}. ", ei.LastPurchaseDate, ei.LastSalesDate, ei.LastTransferDate, ei.LastStockAdjustDate, ei.LastStockCountDate)

            Dim stockCountCheck As Boolean = CustomisationService.GetCustomisation(MxCustomisation.CustomisationFunction.NumberInactiveDaysCheckStateAgainstLastStockCount, ei.EntityID) = 1
            message.AppendFormat("Customisation Stock Count Specific Checks = {0}. ", stockCountCheck)
            If stockCountCheck Then
                ' These count checks are repeated here without the transaction argument, for the
                ' audit text only.
                message.AppendFormat("Non Zero Count Exists = {0}. Zero Count Exists = {1}. ", TransactionStockCountService.NonZeroCountExists(ei.EntityID, ei.ItemID, compareDate), TransactionStockCountService.ZeroCountExists(ei.EntityID, ei.ItemID, compareDate))
            End If
        End If

        message.AppendFormat("EntityID = {0}. ItemID = {1}", entityID, itemID)
        AuditMessage(entityID, AuditItem.AuditEvent.Task_Processing, "Remove Unused Items - Discontinued Item Info", message.ToString)
    End Sub

    ''' <summary>
    ''' The store name is appended only when the entity is found. The internal ID is appended either
    ''' way.
    ''' </summary>
    Private Sub DefineEntityText(ByVal entityID As Long, ByVal entityText As System.Text.StringBuilder, ByVal transaction As SqlTransaction)
        Dim store As Entity = EntityService.GetEntityByEntityID(entityID, transaction)
        If store IsNot Nothing Then
            entityText.AppendFormat(" Store: {0}", store.Entity)
        End If
        entityText.AppendFormat(" [Internal: {0}]", entityID)
    End Sub

    ''' <summary>
    ''' The item line holds the description, the code in brackets, the internal ID and the
    ''' last-activity text. If the item is not found, _auditMessage is empty, but a blank line is
    ''' still added to the notification.
    ''' </summary>
    Private Sub CreateInActiveMessage(ByVal ei As EntityItem, ByVal transaction As SqlTransaction, ByVal dateFormat As String)
        Dim entityText As New System.Text.StringBuilder
        Dim itemText As New System.Text.StringBuilder

        DefineEntityText(ei.EntityID, entityText, transaction)

        Dim item As Item = ItemService.GetByItemID_Reader(ei.ItemID, transaction)
        If item IsNot Nothing Then
            itemText.AppendFormat("Item: {1} [{0}] [Internal: {2}] | {3}", item.ItemCode, item.Description, item.ItemID, GenerateLastProcessText(ei, dateFormat))
        End If
        _auditMessage = itemText.ToString

        ' The header is added once per store, on the first deactivated item.
        If _autoNotifyMessage = "" Then
            _autoNotifyMessage = SetupNotifyHeader("These Items Have Been Set To Inactive by the RemoveUnUsedItems Task for", entityText.ToString)
        End If

        itemText.AppendLine()
        ' Each added line is preceded by a space and ends with the newline appended above.
        _autoNotifyMessage = String.Format("{0} {1}", _autoNotifyMessage, itemText)
    End Sub

    ''' <summary>
    ''' Picks the latest of the purchase, sale, stock-adjust, stock-count and transfer dates, in
    ''' that order, using strict &gt;, so the earlier type wins a tie. For example, a purchase and a
    ''' sale at the same moment give "Ordered".
    ''' </summary>
    Private Function GenerateLastProcessText(ByVal ei As EntityItem, ByVal dateFormat As String) As String
        Dim lastActionDate As Date
        Dim lastActionType As String
        With ei
            lastActionDate = .LastPurchaseDate
            lastActionType = "Ordered"

            If .LastSalesDate > lastActionDate Then
                lastActionDate = .LastSalesDate
                lastActionType = "Sold"
            End If

            If .LastStockAdjustDate > lastActionDate Then
                lastActionDate = .LastStockAdjustDate
                lastActionType = "Wasted"
            End If

            If .LastStockCountDate > lastActionDate Then
                ' LastStockCountDate is nullable. When it is Nothing, the comparison above is not
                ' True, so the branch is skipped.
                lastActionDate = .LastStockCountDate.Value
                lastActionType = "Stock Counted"
            End If

            If .LastTransferDate > lastActionDate Then
                lastActionDate = .LastTransferDate
                lastActionType = "Transferred"
            End If

            ' "No Activity" is returned only when the latest date equals DATE_NULL.
            If lastActionDate = MxConstants.DATE_NULL Then
                Return "No Activity"
            Else
                Return String.Format("Last {0} @ {1}", lastActionType, Format(lastActionDate, dateFormat))
            End If
        End With

    End Function

    ''' <summary>
    ''' The vendor line holds the vendor name (when found), the description, the vendor code in
    ''' brackets and the vendor entity item's internal ID. The vendor lookup is not given the
    ''' transaction.
    ''' </summary>
    Private Sub CreateDiscontinueMessage(ByVal vei As VendorEntityItem, ByVal itemDeactivated As Boolean, ByVal transaction As SqlTransaction)
        Dim entityText As New System.Text.StringBuilder
        Dim vendorText As New System.Text.StringBuilder

        DefineEntityText(vei.EntityID, entityText, transaction)

        Dim vendor As Vendor = VendorService.GetVendorByVendorID(vei.VendorID)

        If vendor IsNot Nothing Then
            vendorText.AppendFormat("Vendor: {0}", vendor.VendorName)
        End If

        vendorText.AppendFormat(" | {1} [{0}] [Internal: {2}]", vei.VendorCode, vei.VendorDescription, vei.VendorEntityItemID)

        If itemDeactivated Then
            vendorText.Append(" | Item Deactivated")
        End If

        _veiAuditMessage = vendorText.ToString

        ' Like the item list, the vendor-code list gets its header once per store, on the first
        ' discontinued code.
        If _veiAutoNotifyMessage = "" Then
            _veiAutoNotifyMessage = SetupNotifyHeader("These Vendor Codes have been Discontinued by the RemoveUnUsedItems Task for", entityText.ToString)
        End If

        vendorText.AppendLine()
        _veiAutoNotifyMessage = String.Format("{0} {1}", _veiAutoNotifyMessage, vendorText)
    End Sub

    ''' <summary>
    ''' Wraps the title and store text in two blank lines before and two after, so the item and
    ''' vendor sections stay apart in the combined body.
    ''' </summary>
    Private Function SetupNotifyHeader(ByVal message As String, ByVal entityText As String) As String
        Dim header As New System.Text.StringBuilder

        header.AppendLine()
        header.AppendLine()
        header.Append(message)
        header.Append(entityText)
        header.AppendLine()
        header.AppendLine()

        Return header.ToString()
    End Function

    Private Sub SendAutoNotificationRemovedItems(ByVal entityID As Long)
        ' Sends nothing when the store had no changes. Otherwise the body is the item section
        ' followed by the vendor-code section, either of which may be empty.
        If _autoNotifyMessage <> "" OrElse _veiAutoNotifyMessage <> "" Then
            AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.RemoveUnusedItems, "List of Unused Items Removed", String.Format("{0} {1}", _autoNotifyMessage, _veiAutoNotifyMessage), 0, entityID)
        End If
    End Sub
End Class
