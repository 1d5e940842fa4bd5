''' <summary>Scheduled orders, pending orders, automatic orders and receipts, transfers, on-order quantities, EDI acknowledgements and prices.</summary>
Public Class OrderingTests
    Implements IClassFixture(Of MailServer)
    ''' <summary>
    ''' Fresh folder for each test instance, used both as the temp report folder and as the task's
    ''' data folders in Run.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' Mail server shared by all tests of the class; each test finds its own mail through the Id
    ''' suffix in the recipient address.
    ''' </summary>
    Private ReadOnly Mail As MailServer
    ''' <summary>
    ''' Ten hex characters of a new GUID, appended to store, vendor, task and order names and to
    ''' addresses so this test's rows and mail don't clash with other tests in the shared database
    ''' and mail server.
    ''' </summary>
    Private ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 10)

    Public Sub New(ByVal mail As MailServer)
        Me.Mail = mail
    End Sub

    ''' <summary>
    ''' Gives a recipient unique to this test instance, so MailsTo only sees this test's mail and
    ''' Single or Empty checks stay meaningful.
    ''' </summary>
    Private Function Address(ByVal who As String) As String
        Return who & Id & "@example.test"
    End Function

    ''' <summary>Schedules the task now and runs one pass of the Server Manager with the settings.</summary>
    Private Sub Run(ByVal taskClass As String, ByVal key As String, ByVal ParamArray settings() As String)
        ' AutoStart<key> switches the task on, the SMTP settings point at the local fixture's
        ' port, and the caller's extra name/value pairs are appended after these.
        UseSettings({"AutoStart" & key, "True", "SmtpServer", "127.0.0.1", "SmtpPort", CStr(Mail.Port), "TempReportFolder", Folder}.Concat(settings).ToArray())
        Dim name = key & Id
        ' Schedules the task named key & Id; the EXCEPT skips the insert when the task is already
        ' scheduled, so calling Run twice in one test doesn't add a second schedule row.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId) SELECT ""TaskNameId"" FROM qryRENVATECTask_GetTask(@p0) EXCEPT SELECT TaskNameId FROM tbTaskSchedule", name)
        ' Makes the task due now on every call, including a repeat Run whose schedule row already
        ' existed, so the single Server Manager pass runs it.
        Scalar("UPDATE tbTaskSchedule SET NextStart = now() WHERE TaskNameId = (SELECT TaskNameId FROM tbTask WHERE TaskName = @p0)", name)
        ' The Server Manager pass must exit with 0; a failure shows up here before any mail or row
        ' is checked.
        Assert.Equal(0, RunServerManager(Folder, TaskElement(taskClass, key, name, Folder, Folder, "False")))
    End Sub

    ''' <summary>
    ''' The store name gets the Id suffix, and the fixed contact and phone are what the
    ''' scheduled-orders vendor mail is later matched against.
    ''' </summary>
    Private Function NewStore(ByVal name As String, Optional ByVal routing As String = Nothing) As Integer
        Return CInt(Scalar("INSERT INTO tbEntity (Entity, EntityTypeID, FirstName, Telephone, RoutingCode) VALUES (@p0, 4, 'Kim', '555 0101', @p1) RETURNING EntityID", name & Id, routing))
    End Function

    ''' <summary>
    ''' The name ends in "True" or "False", so a regular vendor and a shipping-notice-only vendor in
    ''' one test get different names and codes; path becomes ElecInterfacePath, which the EDI tests
    ''' use as the directory to read.
    ''' </summary>
    Private Function NewVendor(ByVal Optional shippingNoticeOnly As Boolean = False, Optional ByVal path As String = Nothing) As Integer
        Return CInt(Scalar("INSERT INTO tbVendor (VendorName, VendorCode, Email, SendScheduledOrderNotification, ReceiveWithShippingNoticeOnly, ElecInterfacePath)
            VALUES (@p0, @p0, @p1, true, @p2, @p3) RETURNING VendorID", "Vendor" & Id & shippingNoticeOnly.ToString(), Address("vendor"), shippingNoticeOnly, path))
    End Function

    ''' <summary>A daily order of the store from the vendor, due by cutoff minutes after midnight, delivered the next day.</summary>
    Private Function NewOrderItem(ByVal store As Integer, ByVal vendor As Integer, ByVal cutoff As Integer) As Integer
        ' Adds a class named Daily only when the table is empty; the order takes the lowest
        ' OrderClassID, and the mail checks expect that class to be Daily.
        If Scalar("SELECT count(*) FROM tbOrderClass").Equals(0L) Then Scalar("INSERT INTO tbOrderClass (OrderClass) VALUES ('Daily')")
        ' Delivery action item at the store starting today; the order points at it through
        ' DerivedActionItemID.
        Dim delivery = Scalar("INSERT INTO tbActionItem (ActionTypeID, Title, EntityID, StartDate) VALUES (2, 'Delivery', @p0, current_date) RETURNING ActionItemID", store)
        ' Recurs every day from 40 days back, so every day since then is a due date.
        ' DerivedItemOffset 1440 minutes puts the derived delivery a day after the order. A cutoff
        ' of 1 gives 00:01, and 600 gives 10:00.
        Return CInt(Scalar("INSERT INTO tbActionItem (ActionTypeID, Title, EntityID, StartDate, RecurDays, VendorID, OrderClassID, OrderCutoffMinutes, DerivedItemOffset, DerivedActionItemID)
            VALUES (1, @p0, @p1, current_date - 40, 1, @p2, (SELECT min(OrderClassID) FROM tbOrderClass), @p3, 1440, @p4) RETURNING ActionItemID", "Order" & Id, store, vendor, cutoff, delivery))
    End Function

    ''' <summary>
    ''' Sets the global (EntityID 0) value for a key by deleting any old row first, so a run never
    ''' leaves two values for one key.
    ''' </summary>
    Private Shared Sub SetValue(ByVal table As String, ByVal keyColumn As String, ByVal key As String, ByVal value As String)
        Scalar("DELETE FROM " & table & " WHERE " & keyColumn & " = @p0 AND EntityID = 0; INSERT INTO " & table & " (" & keyColumn & ", EntityID, Value) VALUES (@p0, 0, @p1)", key, value)
    End Sub

    Private Function SupplyOrder(ByVal store As Integer, ByVal vendor As Integer, ByVal status As String, ByVal item As Integer, ByVal qty As Integer) As Integer
        ' Fixed entry timestamp, which the acknowledgement mail is expected to quote as the order
        ' time; the vendor code is copied from the vendor row, and the order is marked as
        ' distribution authorised.
        Dim number = CInt(Scalar("INSERT INTO tbTransactionSupplyOrder (EntityID, VendorID, sVendor_cd, sStatus, DistributionAuthorised, iEntry_dt) VALUES (@p0, @p1, (SELECT VendorCode FROM tbVendor WHERE VendorID = @p1), @p2, 1, '2024-03-14 09:30') RETURNING iTransaction_num", store, vendor, status))
        ' One detail line at unit cost 2, and the transaction number is returned for linking and
        ' lookups.
        Scalar("INSERT INTO tbTransactionSupplyOrderDetail (iTransaction_num, ItemID, Quantity, UnitCost) VALUES (@p0, @p1, @p2, 2)", number, item, qty)
        Return number
    End Function

    <Fact>
    Public Sub ScheduledOrdersTellLateStoresOnceAndVendorsWhoOrderedAndPurgeOldDays()
        Dim late = NewStore("Late"), placed = NewStore("Placed"), vendor = NewVendor()
        ' With a one-minute cutoff, each day's cutoff (00:01) has already passed when the test
        ' runs, except during the first minute after midnight.
        Dim lateItem = NewOrderItem(late, vendor, 1), placedItem = NewOrderItem(placed, vendor, 1)
        ' The placed store's order has status Sent, which isn't in the pending statuses set below.
        Dim po = SupplyOrder(placed, vendor, "Sent", 0, 1)
        ' Today's instance links the placed store to its order; the second instance is 35 days old
        ' with no order, older than the 30-day purge age, so the run must delete it.
        Scalar("INSERT INTO tbActionItemInstance (ActionItemID, ActionItemDate, EntityID, TransactionSupplyOrderID) VALUES (@p0, current_date, @p1, @p2), (@p0, current_date - 35, @p1, NULL)", placedItem, placed, po)
        ' Notice type 15 recipient for the late store; the "not placed" mail to the store goes
        ' here.
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (15, @p0, @p1)", late, Address("late"))
        SetValue("tbCustomisation", "CustomisationFunction", "SchedOrderPurgeOnAgeDays", "30")
        SetValue("tbConfiguration", "ConfigurationKey", "PendingOrderStatus", "Open,Held")

        Run("TaskScheduledOrders", "ScheduledOrders")

        ' Single fails if the late store got no mail with this subject or more than one.
        Dim storeMail = Mail.MailsTo(Address("late")).Single(Function(m) m.Contains("Subject: 2 order(s) have not been placed"))
        ' Yesterday's missed day is listed with the cutoff 00:01 derived from the one-minute
        ' cutoff, in dd MMM yyyy form.
        Assert.Contains("Order: Order" & Id & ". Vendor: Vendor" & Id & "False. Order Class Daily. Scheduled for: " & Date.Today.AddDays(-1).ToString("dd MMM yyyy") & " cutoff 00:01", storeMail)
        Dim vendorMail = Mail.MailsTo(Address("vendor")).Single()
        ' \s+ allows the line break after the heading; the two spaces before Phone are part of the
        ' expected text.
        Assert.Matches("Stores which have placed orders:\s+Store: Placed" & Id & " Contact: Kim  Phone: 555 0101", vendorMail)
        Assert.Contains("Ref#: " & po, vendorMail)
        Assert.Matches("Stores which should have placed an order but have not:\s+Store: Late" & Id, vendorMail)
        ' Both notified flags on today's late instance must be set; the second run below checks
        ' that they stop repeat mail.
        Assert.Equal(True, Scalar("SELECT EntityNotifiedOverdueOrder AND VendorNotifiedNotPlaced FROM tbActionItemInstance WHERE ActionItemID = @p0 AND ActionItemDate = current_date", lateItem))
        ' Every instance of the placed order older than 30 days must have been purged.
        Assert.Equal(0L, Scalar("SELECT count(*) FROM tbActionItemInstance WHERE ActionItemID = @p0 AND ActionItemDate < current_date - 30", placedItem))

        ' A second run must send nothing new: the late store and the vendor still have exactly one
        ' mail each.
        Run("TaskScheduledOrders", "ScheduledOrders")
        Assert.Single(Mail.MailsTo(Address("late")))
        Assert.Single(Mail.MailsTo(Address("vendor")))
    End Sub

    <Fact>
    Public Sub PendingOrdersWarnStoresWhoseCloseIsNearAndNotThoseWhoOrdered()
        Dim closing = NewStore("Closing"), open = NewStore("Open"), done = NewStore("Done"), vendor = NewVendor()
        ' Each "store|close time" pair sets today's hours: the closing and done stores close at
        ' 00:01, the open store at 23:59.
        For Each close In {closing & "|00:01", open & "|23:59", done & "|00:01"}
            ' The day of week comes from now(), so the trading time applies to today whenever the
            ' test runs.
            Scalar("INSERT INTO tbEntityTradingTime (EntityID, DayOfWeek, OpenTime, CloseTime) VALUES (@p0, extract(dow FROM now()), '00:00', CAST(@p1 AS time))", CInt(close.Split("|"c)(0)), close.Split("|"c)(1))
        Next
        ' Cutoff 600 minutes, 10:00, for the closing and open stores.
        NewOrderItem(closing, vendor, 600)
        NewOrderItem(open, vendor, 600)
        ' The done store's order for today is marked NotRequired, so it must not be warned even
        ' though its close has passed.
        Scalar("INSERT INTO tbActionItemInstance (ActionItemID, ActionItemDate, EntityID, NotRequired) VALUES (@p0, current_date, @p1, true)", NewOrderItem(done, vendor, 600), done)
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (15, @p0, @p1), (15, @p2, @p3), (15, @p4, @p5)",
               closing, Address("closing"), open, Address("open"), done, Address("done"))

        ' Threshold of one minute before closing time.
        Run("TaskScheduledOrdersPending", "ScheduledOrdersPending", "ScheduledOrdersPendingThresholdMinutes", "1")

        ' The closing store gets exactly one warning naming the vendor, the Daily class and
        ' today's date.
        Assert.Contains("Subject: Scheduled Daily Order for vendor Vendor" & Id & "False on " & Date.Today.ToString("dd MMM yyyy") & " still to be placed", Mail.MailsTo(Address("closing")).Single())
        ' Checked only before 23:58, because in the last minutes before the open store's 23:59
        ' close a warning could be due.
        If Date.Now.TimeOfDay < New TimeSpan(23, 58, 0) Then Assert.Empty(Mail.MailsTo(Address("open")))
        Assert.Empty(Mail.MailsTo(Address("done")))
    End Sub

    <Fact>
    Public Sub AutoOrdersPlaceBegunOrdersPastTheirCutoffAndReceiveOverdueDeliveries()
        ' One regular vendor and one vendor whose orders are received only with a shipping notice.
        Dim store = NewStore("Auto"), vendor = NewVendor(), noticeOnly = NewVendor(True)
        Dim item = CInt(Scalar("INSERT INTO tbItem (ItemCode, Description) VALUES (@p0, 'Flour') RETURNING ItemID", "F" & Id))
        Dim orderItem = NewOrderItem(store, vendor, 1)
        Dim salesOrder = Scalar("INSERT INTO tbTransactionSalesOrder (EntityID) VALUES (@p0) RETURNING TransactionSalesOrderID", store)
        ' Two sales-order lines for the same item and vendor, quantities 5 and 3; the supply order
        ' made from them must total 8.
        Scalar("INSERT INTO tbTransactionSalesOrderDetail (TransactionSalesOrderID, VendorID, ItemID, Quantity, UnitCost) VALUES (@p0, @p1, @p2, 5, 2), (@p0, @p1, @p2, 3, 2)", salesOrder, vendor, item)
        ' Today's order instance linked to the sales order is a begun order, and its one-minute
        ' cutoff has passed.
        Scalar("INSERT INTO tbActionItemInstance (ActionItemID, ActionItemDate, EntityID, TransactionSalesOrderID) VALUES (@p0, current_date, @p1, @p2)", orderItem, store, salesOrder)
        ' Both orders are Open: 4 from the regular vendor, 9 from the notice-only vendor.
        Dim due = SupplyOrder(store, vendor, "Open", item, 4), waiting = SupplyOrder(store, noticeOnly, "Open", item, 9)
        ' One delivery instance (the order's derived action item) dated today for each of the two
        ' supply orders.
        Scalar("INSERT INTO tbActionItemInstance (ActionItemID, ActionItemDate, EntityID, TransactionSupplyOrderID)
                SELECT DerivedActionItemID, current_date, @p0, CAST(o AS int) FROM tbActionItem, (VALUES (@p1), (@p2)) v(o) WHERE ActionItemID = @p3", store, due, waiting, orderItem)

        Run("TaskAutoOrders", "AutoOrders")

        ' The automatic supply order is found by its sales order, Open status and a required date
        ' one day ahead.
        Dim po = Scalar("SELECT iTransaction_num FROM tbTransactionSupplyOrder WHERE TransactionSalesOrderID = @p0 AND sStatus = 'Open' AND iRequired_dt = current_date + 1", salesOrder)
        ' 5 + 3 = 8.
        Assert.Equal(8D, CDec(Scalar("SELECT sum(Quantity) FROM tbTransactionSupplyOrderDetail WHERE iTransaction_num = @p0", po)))
        ' The order instance now carries the new supply order and a derived instance.
        Assert.Equal(po, Scalar("SELECT TransactionSupplyOrderID FROM tbActionItemInstance WHERE ActionItemID = @p0 AND DerivedInstanceID IS NOT NULL", orderItem))
        ' The vendor is mailed the purchase order with a PDF attached.
        Assert.Contains("application/pdf", Mail.MailsTo(Address("vendor")).Single(Function(m) m.Contains("Purchase Order # " & po.ToString())))
        ' One audit row for creating the order and one for emailing it.
        Assert.Equal(2L, Scalar("SELECT count(*) FROM tbAuditLog WHERE Value1 = @p0 AND Source IN ('EmailPurchaseOrder', 'AutomaticOrderCreation')", store))
        ' The overdue delivery from the regular vendor is received automatically.
        Assert.Equal("Received", Scalar("SELECT sStatus FROM tbTransactionSupplyOrder WHERE iTransaction_num = @p0", due))
        ' The notice-only vendor's order stays Open without a shipping notice.
        Assert.Equal("Open", Scalar("SELECT sStatus FROM tbTransactionSupplyOrder WHERE iTransaction_num = @p0", waiting))
        ' Only the received 4 reach stock; the waiting order's 9 don't.
        Assert.Equal(4D, CDec(Scalar("SELECT OnHandQty FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, item)))
        Assert.Equal(1L, Scalar("SELECT count(*) FROM tbAuditLog WHERE Value1 = @p0 AND Source = 'AutomaticReceiveOrder'", store))
    End Sub

    ''' <summary>Two transfers sent and requested two hours ago, one sent now, one left open; with the final action given.</summary>
    Private Function Transfers(ByVal action As String) As Integer()
        Dim source = NewStore("From"), [to] = NewStore("To")
        Dim item = CInt(Scalar("INSERT INTO tbItem (ItemCode) VALUES ('T') RETURNING ItemID"))
        ' The source store starts with 10 on hand, so returned stock is easy to see.
        Scalar("INSERT INTO tbEntityItem (EntityID, ItemID, OnHandQty) VALUES (@p0, @p1, 10)", source, item)
        ' Each "status|hours ago" pair backdates both TransferDate and CreateDate by that many
        ' hours.
        Dim ids = {"Sent|2", "Requested|2", "Sent|0", "Open|2"}.Select(Function(t) CInt(Scalar("INSERT INTO tbTransactionTransfer (TransferFromEntityID, TransferToEntityID, TransferStatus, TransferDate, CreateDate)
            VALUES (@p0, @p1, @p2, localtimestamp - @p3 * interval '1 hour', localtimestamp - @p3 * interval '1 hour') RETURNING TransactionTransferID", source, [to], t.Split("|"c)(0), CInt(t.Split("|"c)(1))))).ToArray()
        For Each transferId In ids
            ' Every transfer moves 3 of the item.
            Scalar("INSERT INTO tbTransactionTransferDetail (TransactionTransferID, ItemID, Quantity) VALUES (@p0, @p1, 3)", transferId, item)
        Next
        ' Notice types 19, 20 and 21 all go to the source store's address.
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (19, @p0, @p1), (20, @p0, @p1), (21, @p0, @p1)", source, Address("from"))
        ' With one-hour limits, the two-hour-old transfers qualify and the one sent now doesn't.
        SetValue("tbConfiguration", "ConfigurationKey", "TransfersAutoFinalActionHours", "1")
        SetValue("tbConfiguration", "ConfigurationKey", "TransfersAutoCancelHours", "1")
        ' The final action is the value each test passes in: "0", "1" or "2".
        SetValue("tbConfiguration", "ConfigurationKey", "TransfersAutoFinalAction", action)
        Run("TaskTransfers", "Transfers")
        Return {source, [to], item}.Concat(ids).ToArray()
    End Function

    <Fact>
    Public Sub TransfersCancelOverdueOnesPuttingSentStockBackAndDeleteStaleOpenOnes()
        Dim t = Transfers("0")
        ' Indexes 3 to 5: the old sent and old requested transfers are cancelled, and the fresh
        ' sent one is left alone.
        Assert.Equal("Cancelled,Cancelled,Sent", String.Join(",", t.Skip(3).Take(3).Select(Function(transferId) Scalar("SELECT TransferStatus FROM tbTransactionTransfer WHERE TransactionTransferID = @p0", transferId))))
        ' 10 + 3 returned from the cancelled sent transfer = 13; the requested transfer adds
        ' nothing back.
        Assert.Equal(13D, CDec(Scalar("SELECT OnHandQty FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", t(0), t(2))))
        ' Index 6 is the stale open transfer, which must be deleted, with one audit row for the
        ' source store.
        Assert.Equal(0L, Scalar("SELECT count(*) FROM tbTransactionTransfer WHERE TransactionTransferID = @p0", t(6)))
        Assert.Equal(1L, Scalar("SELECT count(*) FROM tbAuditLog WHERE Source = 'TransferOpenAutoDeleted' AND Value1 = @p0", t(0)))
        ' Two cancel mails, one for each cancelled transfer.
        Assert.Equal(2, Mail.MailsTo(Address("from")).Where(Function(m) m.Contains("Subject: Auto Cancelling transfer")).Count())
    End Sub

    <Fact>
    Public Sub TransfersReceiveSentOnesAtTheReceivingStoreOrNotifyOnce()
        Dim t = Transfers("1")
        ' Action "1" receives the old sent transfer.
        Assert.Equal("Received", Scalar("SELECT TransferStatus FROM tbTransactionTransfer WHERE TransactionTransferID = @p0", t(3)))
        ' The receiving store has no stock row before, so it ends with exactly the 3 transferred.
        Assert.Equal(3D, CDec(Scalar("SELECT OnHandQty FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", t(1), t(2))))
        ' Action "2" makes a new pair of stores and transfers; the old sent transfer stays Sent
        ' but gets a NotifyDate.
        t = Transfers("2")
        Assert.Equal(1L, Scalar("SELECT count(*) FROM tbTransactionTransfer WHERE TransactionTransferID = @p0 AND TransferStatus = 'Sent' AND NotifyDate IS NOT NULL", t(3)))
        Run("TaskTransfers", "Transfers")
        ' After a second run there is still one notify mail for that transfer. Both Transfers
        ' calls share this test's address, so the regex picks the transfer id, and \b stops longer
        ' ids that start with the same digits from matching.
        Assert.Single(Mail.MailsTo(Address("from")).Where(Function(m) Text.RegularExpressions.Regex.IsMatch(m, "Subject: Auto Notifying transfer - " & t(3) & "\b")))
    End Sub

    <Fact>
    Public Sub SyncOnOrderNumbersCountsTheLinesOfOpenSupplyOrders()
        Dim store = NewStore("OnOrder"), vendor = NewVendor()
        Dim item = CInt(Scalar("INSERT INTO tbItem (ItemCode) VALUES ('O') RETURNING ItemID"))
        ' Starts at a stale 99, so the result must come from recounting.
        Scalar("INSERT INTO tbEntityItem (EntityID, ItemID, OnOrderQty) VALUES (@p0, @p1, 99)", store, item)
        SupplyOrder(store, vendor, "Open", item, 7)
        SupplyOrder(store, vendor, "Received", item, 5)

        Run("TaskSyncOnOrderNumbers", "SyncOnOrderNumbers")

        ' Only the Open order's 7 counts; the Received order's 5 is ignored.
        Assert.Equal(7D, CDec(Scalar("SELECT OnOrderQty FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, item)))
    End Sub

    <Fact>
    Public Sub SyscoAcknowledgementsAndPriceUpdatesAreMailedPricesSetAndFilesArchived()
        ' Acknowledgement directory, set as the vendor's ElecInterfacePath.
        Dim ack = Path.Combine(Folder, "sysco")
        Directory.CreateDirectory(ack)
        ' The store's routing code, three characters of Id, is placed after the sender prefix in
        ' the interchange header, which ties the files to this store.
        Dim routing = Id.Substring(0, 3), store = NewStore("Sysco", routing), vendor = NewVendor(False, ack)
        Dim item = CInt(Scalar("INSERT INTO tbItem (ItemCode) VALUES ('S') RETURNING ItemID"))
        ' Vendor item code "7001" & Id at price 10; the price file below changes it.
        Scalar("INSERT INTO tbVendorEntityItem (VendorID, EntityID, ItemID, VendorCode, PurchasePrice) VALUES (@p0, @p1, @p2, @p3, 10)", vendor, store, item, "7001" & Id)
        ' This order number goes into the BAK segment, so the acknowledgement matches it.
        Dim po = SupplyOrder(store, vendor, "Open", item, 1)
        ' Notice types 16 and 17 for the store; the acknowledgement and price mails both go to
        ' this address.
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (16, @p0, @p1), (17, @p0, @p1)", store, Address("sysco"))
        Dim isa = "ISA*00*          *00*          *ZZ*SYSCO" & routing & "       *ZZ*RENVATEC       *240315*1405*U*00401*000000001*0*P*>~"
        ' Two lines: the first accepted for 10, the second rejected for 4, which gives the total
        ' quantity of 14 checked below.
        File.WriteAllText(Path.Combine(ack, "po.855"), isa & "GS*PR*SYSCO*RENVATEC*20240315*1405*1*X*004010~ST*855*0001~BAK*00*AC*" & po & "*20240315~" &
            "PO1*1*10*CS*12.50**VN*7001~PID*F****FLOUR~ACK*IA*10*CS*068*20240316**UP*0001*VN*7001~" &
            "PO1*2*4*CS*3.00**VN*7002~PID*F****SUGAR~ACK*IR*0*CS*068*20240316**UP*0002*VN*7002~SE*10*0001~GE*1*1~IEA*1*000000001~")
        ' The first LIN carries the full vendor item code with price 8.00 (was 10); item 9999
        ' matches nothing and must be listed as not found.
        File.WriteAllText(Path.Combine(ack, "prices.832"), isa & "GS*SC*SYSCO*RENVATEC*20240315*1405*2*X*004010~ST*832*0001~BCT*PS~" &
            "LIN*1*VN*7001" & Id & "~PID*F*08***FLOUR~CTP**PRC*8.00~LIN*2*VN*9999~PID*F*08***SALT~CTP**PRC*1.00~SE*8*0001~GE*1*2~IEA*1*000000001~")
        ' A file without an EDI extension, which must be left in place.
        File.WriteAllText(Path.Combine(ack, "other.txt"), "x")

        Run("TaskSyscoOrderAck", "SyscoOrderAck", "SyscoAckDir", ack)

        ' Undoes quoted-printable soft line breaks and =3D so the HTML text can be matched whole.
        Dim mails = Mail.MailsTo(Address("sysco")).Select(Function(m) Text.RegularExpressions.Regex.Replace(m, "=\r?\n", "").Replace("=3D", "=")).ToList()
        Dim ackMail = mails.Single(Function(m) m.Contains("Subject: Sysco" & Id & ": Order #" & po & " accepted"))
        ' The interchange date and time from the ISA header are shown as "As of".
        Assert.Contains("acknowledged and accepted (As of 15-Mar-2024 14:05)", ackMail)
        ' The order's entry timestamp from SupplyOrder.
        Assert.Contains("This order was placed by Sysco" & Id & " on 14-Mar-2024 09:30", ackMail)
        Assert.Contains("Items accepted:", ackMail)
        Assert.Contains("Items rejected:", ackMail)
        ' 10 accepted + 4 rejected = 14.
        Assert.Contains("Total quantity: 14", ackMail)
        Dim priceMail = mails.Single(Function(m) m.Contains("Subject: Sysco" & Id & ": Item Prices Updated"))
        Assert.Contains("1 items have been updated", priceMail)
        Assert.Contains("could not be found:</th></tr><tr><td style=""PADDING-RIGHT:10px"">9999</td><td>SALT", priceMail)
        Assert.Contains("changed over 20% in price", priceMail)
        ' Price 10 becomes 8 for the matched item.
        Assert.Equal(8D, CDec(Scalar("SELECT PurchasePrice FROM tbVendorEntityItem WHERE VendorID = @p0", vendor)))
        Assert.True(File.Exists(Path.Combine(ack, "Archive", "po.855")) AndAlso File.Exists(Path.Combine(ack, "Archive", "prices.832")))
        ' GetFiles lists only the top level, so both EDI files must have left it for Archive.
        Assert.Equal({"other.txt"}, Directory.GetFiles(ack).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub SyscoAcknowledgementOfAnUnknownOrderGoesToTheRecipientsForEveryStoreAndIsArchived()
        Dim ack = Path.Combine(Folder, "sysco-unknown")
        Directory.CreateDirectory(ack)
        ' A recipient with no store for notice type 16.
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (16, NULL, @p0)", Address("everyone"))
        ' Its interchange date (month 13) is no date: the acknowledgement goes without one.
        File.WriteAllText(Path.Combine(ack, "unknown.855"), "ISA*00*          *00*          *ZZ*SYSCO          *ZZ*RENVATEC       *241315*1405*U*00401*000000001*0*P*>~" &
            "GS*PR*SYSCO*RENVATEC*20240315*1405*1*X*004010~ST*855*0001~BAK*00*AC*0*20240315~PO1*1*10*CS*12.50**VN*7001~PID*F****FLOUR~ACK*IA*10*CS*068*20240316**UP*0001*VN*7001~SE*6*0001~GE*1*1~IEA*1*000000001~")
        ' The Finally removes the store-less recipient so it doesn't receive acknowledgements in
        ' other tests that share the database.
        Try
            Run("TaskSyscoOrderAck", "SyscoOrderAck", "SyscoAckDir", ack)

            ' The BAK order number 0 matches no order, and the mail still goes to the store-less
            ' recipient.
            Assert.Contains("Order #0 accepted", Mail.MailsTo(Address("everyone")).Single())
            Assert.True(File.Exists(Path.Combine(ack, "Archive", "unknown.855")))
        Finally
            Scalar("DELETE FROM tbAutoNotification WHERE EmailAddress = @p0", Address("everyone"))
        End Try
    End Sub
End Class
