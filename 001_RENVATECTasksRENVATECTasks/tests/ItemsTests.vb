Imports RENVATEC.Tasks.RENVATECTasks

''' <summary>The item and inventory tasks, each run by the Server Manager on rows it makes.</summary>
Public Class ItemsTests
    ''' <summary>
    ''' Each test's own folder, since xUnit builds a new instance per test. It holds the stock-take
    ''' files and the task logs.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()

    ''' <summary>Schedules a new task of the class now and makes one Server Manager pass; returns its exit code.</summary>
    Private Function RunTask(ByVal taskClass As String, ByVal key As String, ParamArray settings() As String) As Integer
        ' The task name is the key plus a GUID, so each test schedules a task no other test uses.
        Dim name = key & Guid.NewGuid().ToString("N")
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)
        ' AutoStart<key> is turned on, and any extra name/value settings follow it.
        UseSettings({"AutoStart" & key, "True"}.Concat(settings).ToArray())
        ' SortInventoryItems is built from its name alone; every other task also gets both folders
        ' and "False".
        Return RunServerManager(Folder, If(key = "SortInventoryItems", TaskElement(taskClass, key, name), TaskElement(taskClass, key, name, Folder, Folder, "False")))
    End Function

    Private Shared Function NewStore(Optional ByVal storeNumber As String = Nothing) As Integer
        ' A random 12-hex store number is used unless one is given. The stock-take test needs a
        ' known number because the folder is named after it.
        Return CInt(Scalar("INSERT INTO tbEntity (Entity, EntityTypeID, StoreNumber) VALUES ('Store ' || @p0, 4, @p0) RETURNING EntityID", If(storeNumber, Guid.NewGuid().ToString("N").Substring(0, 12))))
    End Function

    ''' <summary>An item of the store: its description, and the SQL for tbEntityItem columns (e.g. "InventoryUnitCost = 2").</summary>
    Private Shared Function NewItem(ByVal store As Integer, ByVal description As String, Optional ByVal entityItem As String = "InUse = true") As Integer
        ' A random suffix keeps each item's code, description and barcode distinct. Description
        ' "Flour" becomes something like "Flour1a2b3c4d", with code "C" + that and barcode "B" +
        ' that.
        Dim item = CInt(Scalar("INSERT INTO tbItem (ItemCode, Description, Barcode) VALUES ('C' || @p0, @p0, 'B' || @p0) RETURNING ItemID", description & Guid.NewGuid().ToString("N").Substring(0, 8)))
        ' The caller's SQL is pasted into the SET clause. The row is first inserted with defaults
        ' and then updated, in one call with two statements.
        Scalar("INSERT INTO tbEntityItem (EntityID, ItemID) VALUES (@p0, @p1); UPDATE tbEntityItem SET " & entityItem & " WHERE EntityID = @p0 AND ItemID = @p1", store, item)
        Return item
    End Function

    Private Shared Sub SetValue(ByVal table As String, ByVal keyColumn As String, ByVal key As String, ByVal store As Integer, ByVal value As String)
        ' Delete and then insert, so a store keeps one value per key however many times this runs.
        ' EntityID 0 is used for the global settings below.
        Scalar("DELETE FROM " & table & " WHERE " & keyColumn & " = @p0 AND EntityID = @p1; INSERT INTO " & table & " (" & keyColumn & ", EntityID, Value) VALUES (@p0, @p1, @p2)", key, store, value)
    End Sub

    Private Shared Function Audits(ByVal source As String, ByVal store As Integer, ByVal message As String) As Integer
        ' Counts audit rows for the source whose Value1 is the store and whose message contains
        ' the text, anywhere in it.
        Return CInt(Scalar("SELECT count(*) FROM tbAuditLog WHERE Source = @p0 AND Value1 = @p1 AND Message LIKE '%' || @p2 || '%'", source, store, message))
    End Function

    Private Shared Function Count(ByVal auditCondition As String) As Integer
        ' The condition is pasted in as raw SQL. Callers count before and after a run to see how
        ' many rows the run added.
        Return CInt(Scalar("SELECT count(*) FROM tbAuditLog WHERE " & auditCondition))
    End Function

    <Fact>
    Public Sub RemoveUnusedItemsDeactivatesIdleItemsDiscontinuesOldCodesAndMailsTheStore()
        Dim store = NewStore(), vendor = CInt(Scalar("INSERT INTO tbVendor (VendorName) VALUES ('Fresh Foods') RETURNING VendorID"))
        ' Items unsold for more than 30 days count as unused.
        SetValue("tbCustomisation", "CustomisationFunction", "InactiveItemMoveNumberOfDays", store, "30")
        ' Notice type 18 with an address gives the store a mail recipient for the removal list.
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (18, @p0, 'store@example.com')", store)
        ' Last sold 60 days ago, past the 30-day limit, so it is deactivated.
        Dim idle = NewItem(store, "Idle", "IntroductionDate = now() - interval '100 days', LastSalesDate = now() - interval '60 days'")
        ' Sold 5 days ago, so it stays in use.
        Dim sold = NewItem(store, "Sold", "IntroductionDate = now() - interval '100 days', LastSalesDate = now() - interval '5 days'")
        Dim code = "INSERT INTO tbVendorEntityItem (VendorID, EntityID, ItemID, VendorCode, IntroductionDate) VALUES (@p0, @p1, @p2, @p3, now() - interval '100 days') RETURNING VendorEntityItemID"
        Scalar(code, vendor, store, idle, "V-IDLE")
        Scalar(code, vendor, store, sold, "V-OLD")
        Dim newCode = Scalar(code, vendor, store, sold, "V-NEW")
        ' V-OLD was last received 40 days ago at 1.5, and V-NEW 10 days ago at 2.5. The newer code
        ' supersedes the older one.
        Scalar("INSERT INTO tbTransactionReceiveLog (VendorID, EntityID, ItemID, VendorCode, ReceivedDate, InventoryUnitCost, InventoryAmt) VALUES " &
               "(@p0, @p1, @p2, 'V-OLD', now() - interval '40 days', 1.5, 6), (@p0, @p1, @p2, 'V-NEW', now() - interval '10 days', 2.5, 4)", vendor, store, sold)
        Using mail As New MailServer
            Assert.Equal(0, RunTask("TaskRemoveUnusedItems", "RemoveUnusedItems", "SmtpServer", "127.0.0.1", "SmtpPort", mail.Port.ToString()))

            Assert.Equal(False, Scalar("SELECT InUse FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, idle))
            Assert.Equal(True, Scalar("SELECT InUse FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, sold))
            ' V-IDLE goes with its inactive item, and V-OLD is superseded by V-NEW. V-NEW keeps
            ' running.
            Assert.Equal("V-IDLE,V-OLD", Scalar("SELECT string_agg(VendorCode, ',' ORDER BY VendorCode) FROM tbVendorEntityItem WHERE EntityID = @p0 AND DiscontinueDate IS NOT NULL", store))
            ' The surviving code takes its cost from its latest receipt, 2.5.
            Assert.Equal(2.5D, CDec(Scalar("SELECT LastPurchaseCost FROM tbVendorEntityItem WHERE VendorEntityItemID = @p0", newCode)))
            ' This audit message names the item by id.
            Assert.Equal(1, Audits("Remove_Unused_Item_Item_Inactive", store, "[Internal: " & idle & "] | Last Sold @"))
            Assert.Equal(2, Audits("Remove_Unused_Item_VendorCode_Discontinued", store, "Vendor: Fresh Foods"))
            Assert.Equal(1, Audits("Task_Processing", 0, "Remove Unused Items Complete. EntityID: " & store & " "))
            ' Exactly one mail matches the store's id tag, and it lists the removed item and code.
            Dim message = mail.MailsTo("[Internal: " & store & "]").Single()
            Assert.Contains("List of Unused Items Removed", message)
            Assert.Contains("V-OLD", message)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveUnusedItemsInStockCountModeKeepsACountedItemAndAuditsAFailureWithItsError()
        Dim store = NewStore()
        SetValue("tbCustomisation", "CustomisationFunction", "InactiveItemMoveNumberOfDays", store, "30")
        ' The stock-count mode switch: staleness is judged on the last stock count rather than on
        ' sales.
        SetValue("tbCustomisation", "CustomisationFunction", "NumberInactiveDaysCheckStateAgainstLastStockCount", store, "1")
        Dim counted = NewItem(store, "Counted", "IntroductionDate = now() - interval '100 days', LastStockCountDate = now() - interval '50 days'")
        Dim zero = NewItem(store, "Zero", "IntroductionDate = now() - interval '100 days', LastStockCountDate = now() - interval '50 days'")
        ' Both items were last counted 10 days ago, within the 30 days. The quantity decides: 3
        ' keeps an item and 0 deactivates it.
        Scalar("INSERT INTO tbTransactionStockCount (EntityID, ItemID, CountDate, Quantity) VALUES (@p0, @p1, now() - interval '10 days', 3), (@p0, @p2, now() - interval '10 days', 0)", store, counted, zero)
        ' The second store's bad setting fails only that store. The before count lets the check
        ' require exactly one new FormatException audit.
        Dim broken = NewStore(), failures = "Source = 'Task_Error' AND Title = 'Fail' AND Message LIKE 'System.FormatException%'", before = Count(failures)
        SetValue("tbCustomisation", "CustomisationFunction", "InactiveItemMoveNumberOfDays", broken, "ninety")
        Try
            Assert.Equal(0, RunTask("TaskRemoveUnusedItems", "RemoveUnusedItems"))
        Finally
            ' The broken store is deleted in Finally, so its bad setting cannot fail other tests'
            ' runs.
            Scalar("DELETE FROM tbEntity WHERE EntityID = @p0", broken)
        End Try

        Assert.Equal(True, Scalar("SELECT InUse FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, counted))
        Assert.Equal(False, Scalar("SELECT InUse FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, zero))
        Assert.Equal(before + 1, Count(failures))
    End Sub

    <Fact>
    Public Sub StockTakePostsEachScannerLineAsACountAndArchivesTheFile()
        Dim storeNumber = Guid.NewGuid().ToString("N").Substring(0, 10), store = NewStore(storeNumber)
        Dim item = NewItem(store, "Flour"), barcode = CStr(Scalar("SELECT Barcode FROM tbItem WHERE ItemID = @p0", item))
        ' The scanner folder is named by store number under stocktake, which is how the file's
        ' lines are tied to the store.
        Dim device = Path.Combine(Folder, "stocktake", storeNumber)
        Directory.CreateDirectory(device)
        ' Each line is a barcode and a quantity. The UNKNOWN barcode matches no item.
        File.WriteAllLines(Path.Combine(device, "batch1.txt"), {barcode & ",12.5", "UNKNOWN,3"})
        ' Another device's file, still being written: its folder is left as it is and the error logged.
        Dim busy = Directory.CreateDirectory(Path.Combine(Folder, "stocktake", "busy")).FullName
        ' FileShare.None keeps the file locked for the whole run, because the run happens inside
        ' this Using block.
        Using upload As New FileStream(Path.Combine(busy, "batch2.txt"), FileMode.Create, FileAccess.Write, FileShare.None)
            Assert.Equal(0, RunTask("TaskStockTake", "StockTake", "StockTakeFileDir", Path.Combine(Folder, "stocktake"), "LogStockTake", "True"))
        End Using
        Assert.True(File.Exists(Path.Combine(busy, "batch2.txt")))
        ' Exactly one StockTake log exists, and it records the locked file's error.
        Assert.Contains("Error: [", File.ReadAllText(Directory.GetFiles(Folder, "StockTake*.log", SearchOption.AllDirectories).Single()))

        ' The count keeps the decimal 12.5, and it is tagged with the device id and the source
        ' file name.
        Assert.Equal(12.5D, CDec(Scalar("SELECT Quantity FROM tbTransactionStockCount WHERE EntityID = @p0 AND ItemID = @p1 AND DeviceID = 'PDT3100' AND FileName = 'batch1.txt'", store, item)))
        Assert.NotEqual(DBNull.Value, Scalar("SELECT LastStockCountDate FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, item))
        Assert.Empty(Directory.GetFiles(device))
        ' The processed file moves under the device's Archive folder with a suffix after
        ' "batch1_".
        Assert.Single(Directory.GetFiles(Path.Combine(device, "Archive"), "batch1_*.txt", SearchOption.AllDirectories))
    End Sub

    ''' <summary>A sales item of the store: sold as the item itself (ItemID) or made to the recipe (item, quantity, ...).</summary>
    Private Shared Function NewSalesItem(ByVal store As Integer, ByVal item As Object, ParamArray recipe() As Object) As Integer
        ' The item is Nothing for sales items made only from a recipe. The recipe pairs (item,
        ' quantity) are read two at a time, so the array must have an even length.
        Dim salesItem = CInt(Scalar("INSERT INTO tbSalesItem (SalesItemCode, ItemID) VALUES (@p0, @p1) RETURNING SalesItemID", "S" & Guid.NewGuid().ToString("N"), item))
        For i = 0 To recipe.Length - 1 Step 2
            Scalar("INSERT INTO tbSalesItemRecipe (SalesItemID, ItemID, Quantity) VALUES (@p0, @p1, @p2)", salesItem, recipe(i), recipe(i + 1))
        Next
        ' A Cost of 99 marks the sales item as never recosted; the tests look for it staying 99.
        Scalar("INSERT INTO tbEntitySalesItem (EntityID, SalesItemID, Cost) VALUES (@p0, @p1, 99)", store, salesItem)
        Return salesItem
    End Function

    Private Shared Function Cost(ByVal store As Integer, ByVal salesItem As Integer) As Decimal
        Return CDec(Scalar("SELECT Cost FROM tbEntitySalesItem WHERE EntityID = @p0 AND SalesItemID = @p1", store, salesItem))
    End Function

    <Fact>
    Public Sub ResyncSalesItemsCostsTheSalesItemsOfChangedItemsOnly()
        Dim store = NewStore()
        Dim changed = NewItem(store, "Beef", "InventoryUnitCost = 2.5, CostChanged = true"), other = NewItem(store, "Bun", "InventoryUnitCost = 1")
        ' The burger uses 3 of the changed item and 1 of the other. The bun is made only from the
        ' unchanged item.
        Dim direct = NewSalesItem(store, changed), burger = NewSalesItem(store, Nothing, changed, 3, other, 1), bun = NewSalesItem(store, other)

        Assert.Equal(0, RunTask("TaskResyncSalesItems", "ResyncSalesItems"))

        Assert.Equal(2.5D, Cost(store, direct))
        ' 3 × 2.5 + 1 × 1 = 8.5. The unchanged item's cost is still used, because one changed
        ' ingredient recosts the whole recipe.
        Assert.Equal(8.5D, Cost(store, burger))
        ' It stays at 99 because its only item has no CostChanged flag.
        Assert.Equal(99D, Cost(store, bun))
        ' The flag is cleared once the item has been handled.
        Assert.Equal(False, Scalar("SELECT CostChanged FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, changed))
    End Sub

    <Fact>
    Public Sub ResyncGenericSalesItemsCostsEverySalesItemAndAuditsIt()
        Dim store = NewStore()
        Dim cheese = NewItem(store, "Cheese", "InventoryUnitCost = 4"), bread = NewItem(store, "Bread", "InventoryUnitCost = 0.5")
        ' Neither item is flagged as changed, so the generic resync must cost everything. Toast is
        ' 0.25 × 4 + 2 × 0.5 = 2, and a slice is 4.
        Dim toast = NewSalesItem(store, Nothing, cheese, 0.25, bread, 2), slice = NewSalesItem(store, cheese)
        Dim audited = "Category = 'Cost' AND Source = 'Update' AND Title = 'Success'", before = Count(audited)

        Assert.Equal(0, RunTask("TaskResyncGenericSalesItems", "ResyncGenericSalesItems"))

        Assert.Equal(2D, Cost(store, toast))
        Assert.Equal(4D, Cost(store, slice))
        ' One audit row for the whole run, not one per sales item.
        Assert.Equal(before + 1, Count(audited))
    End Sub

    <Fact>
    Public Sub SortInventoryItemsPutsTheRecentImportsLastInTheTravelPath()
        Dim store = NewStore()
        ' Items imported within 7 days count as recent.
        SetValue("tbConfiguration", "ConfigurationKey", "SortByInDays", store, "7")
        Dim location = CInt(Scalar("INSERT INTO tbEntityLocation (EntityID, Location) VALUES (@p0, 'Cool room') RETURNING EntityLocationID", store))
        Dim place = "INSERT INTO tbEntityLocationItem (EntityLocationID, ItemID, TravelPath, ImportDate) VALUES (@p0, @p1, @p2, now() - make_interval(days => @p3)) RETURNING EntityLocationItemID"
        ' The rows are Milk at path 5 and Eggs at path 2, both imported 30 days ago. Then come
        ' Butter with no path, imported 1 day ago, and Apples at path 1, imported 2 days ago.
        Dim rows = {Scalar(place, location, NewItem(store, "Milk"), 5, 30), Scalar(place, location, NewItem(store, "Eggs"), 2, 30),
                    Scalar(place, location, NewItem(store, "Butter"), Nothing, 1), Scalar(place, location, NewItem(store, "Apples"), 1, 2)}

        Assert.Equal(0, RunTask("TaskSortInventoryItemImportItems", "SortInventoryItems"))

        ' The older items keep their relative order, renumbered: Eggs 1, Milk 2. The recent ones
        ' follow as Apples 3 and Butter 4.
        Assert.Equal({2, 1, 4, 3}, rows.Select(Function(r) CInt(Scalar("SELECT TravelPath FROM tbEntityLocationItem WHERE EntityLocationItemID = @p0", r))).ToArray())
    End Sub

    <Fact>
    Public Sub EndOfDayInventoryWritesOffWhatIsLeftOfTheDaysProduction()
        Dim store = NewStore(), item = NewItem(store, "Soup")
        ' A count of 10 yesterday and 2 wasted since leave 8 on hand.
        Scalar("INSERT INTO tbTransactionStockCount (EntityID, ItemID, CountDate, Quantity) VALUES (@p0, @p1, now() - interval '1 day', 10)", store, item)
        Scalar("INSERT INTO tbTransactionStockAdjust (EntityID, ItemID, AdjustDate, Quantity, Reason) VALUES (@p0, @p1, now() - interval '2 hours', -2, 'Waste')", store, item)
        Dim production = Scalar("INSERT INTO tbBOMProduction (EntityID, ItemID, Quantity) VALUES (@p0, @p1, 4) RETURNING BOMProductionID", store, item)

        Assert.Equal(0, RunTask("TaskEndOfDayInventory", "EndOfDayInventory"))

        ' The end-of-day write-off takes the whole 8, so stock on hand is 0.
        Assert.Equal(-8D, CDec(Scalar("SELECT Quantity FROM tbTransactionStockAdjust WHERE EntityID = @p0 AND ItemID = @p1 AND Reason = 'EOD'", store, item)))
        Assert.Equal(0D, CDec(Scalar("SELECT dbo.fnStockOnHand(@p0, @p1, localtimestamp)", store, item)))
        Assert.Equal(True, Scalar("SELECT Cleared FROM tbBOMProduction WHERE BOMProductionID = @p0", production))
        Assert.NotEqual(DBNull.Value, Scalar("SELECT LastStockAdjustDate FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, item))
        ' The store id is passed as a string for this comparison. The detail records the item and
        ' the written-off quantity.
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbPolledLog WHERE EntityID = @p0 AND Detail = 'ItemID: ' || @p1 || ' Quantity: -8'", store.ToString(), item)))
    End Sub

    <Fact>
    Public Sub ClosingStockWritesEachDaysStockForThePeriodAndAuditsIt()
        Dim store = NewStore(), item = NewItem(store, "Rice", "InventoryUnitCost = 2")
        ' The period setting is global (EntityID 0).
        SetValue("tbCustomisation", "CustomisationFunction", "ClosingStockCalculationPeriod", 0, "1")
        Scalar("INSERT INTO tbTransactionStockCount (EntityID, ItemID, CountDate, Quantity) VALUES (@p0, @p1, current_date - 10 + time '10:00', 5)", store, item)
        Scalar("INSERT INTO tbTransactionStockAdjust (EntityID, ItemID, AdjustDate, Quantity) VALUES (@p0, @p1, current_date - 1 + time '10:00', 2)", store, item)
        Dim audited = "Category = 'POSImport' AND Source = 'Generate' AND Title = 'Success'", before = Count(audited)

        ' Over the eight days from a week ago to today, stock is 5 until the adjustment yesterday
        ' and 7 after it. At a unit cost of 2, that gives values of 10 and 14.
        Assert.Equal(0, RunTask("TaskClosingStock", "ClosingStock"))

        ' A period of one week: the eight days from a week ago to today.
        Assert.Equal("8: 5.0000 10.0000,7.0000 14.0000", Scalar("SELECT count(*) || ': ' || string_agg(DISTINCT Quantity || ' ' || Value, ',') FROM tbClosingStock WHERE EntityID = @p0 AND ItemID = @p1", store, item))
        Assert.Equal(before + 1, Count(audited))
    End Sub

    <Fact>
    Public Sub ProcessPriceTemplatesPricesStoresAndTillsAndDropsExpiredTemplates()
        ' This replaces the single POS update settings row for the whole database, switching on
        ' every automatic update and send.
        Scalar("DELETE FROM tbPosUpdateSetting; INSERT INTO tbPosUpdateSetting (AutoUpdate, AutoUpdateStorePrice, AutoUpdatePosPrice, AutoSendToPos) VALUES (true, true, true, true)")
        Dim store = NewStore(), salesItem = NewSalesItem(store, Nothing)
        Dim template = "INSERT INTO tbPriceTemplate (EntityID, StartDate, EndDate) VALUES (@p0, now() - make_interval(days => @p1), now() + make_interval(days => @p2)) RETURNING PriceTemplateID"
        ' "Older" applies to all stores (EntityID 0) and has run for 10 days. "Current" is the
        ' store's own and started a day ago. "Expired" ended two days ago.
        Dim older = Scalar(template, 0, 10, 10), current = Scalar(template, store, 1, 10), expired = Scalar(template, store, 10, -2)
        Scalar("INSERT INTO tbPriceTemplateItem (PriceTemplateID, SalesItemID, Price) VALUES (@p0, @p3, 3), (@p1, @p3, 4.5), (@p2, @p3, 6)", older, current, expired, salesItem)

        Assert.Equal(0, RunTask("TaskProcessPriceTemplates", "PricingTemplates"))

        ' The store's current template price, 4.5, wins over both the global 3 and the expired 6.
        ' It is written as both the store price and the till price and marked as sent.
        Assert.Equal("4.5000 4.5000 true", Scalar("SELECT Price || ' ' || PosPrice || ' ' || PosPriceSent FROM tbEntitySalesItem WHERE EntityID = @p0 AND SalesItemID = @p1", store, salesItem))
        Assert.Equal(4.5D, CDec(Scalar("SELECT Price FROM tbPosPriceUpdate WHERE EntityID = @p0 AND SalesItemID = @p1", store, salesItem)))
        ' The expired template is deleted outright.
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbPriceTemplate WHERE PriceTemplateID = @p0", expired)))
    End Sub

    <Fact>
    Public Sub AutoUpdateUPTSetsTheUnitsPerThousandOfYesterdaysSalesAndStartsOnItsOwnSwitch()
        Dim store = NewStore(), patty = NewItem(store, "Patty"), drink = NewItem(store, "Drink")
        Dim burger = NewSalesItem(store, Nothing, patty, 2), cola = NewSalesItem(store, drink)
        ' Noon of the previous UTC day, which falls in yesterday's sales whatever the time of day.
        Dim code = "SELECT SalesItemCode FROM tbSalesItem WHERE SalesItemID = @p0", yesterday = Date.UtcNow.Date.AddHours(-12)
        ' Yesterday's sales total 400 + 100 = 500, counted once each. The 50 drinks from the day
        ' before must be ignored.
        Scalar("INSERT INTO tbPolledData (EntityID, TransactionDate, PollItem, Quantity, Amount) VALUES (@p0, @p1, @p2, 10, 400), (@p0, @p1, @p3, 5, 100), (@p0, @p4, @p3, 50, 100)",
               store, yesterday, Scalar(code, burger), Scalar(code, cola), yesterday.AddDays(-1))

        Assert.Equal(0, RunTask("TaskAutoUpdateUPT", "AutoUpdateUPT"))

        ' The burger uses 2 patties: 10 × 2 = 20 patties per 500 of sales, or 40 per thousand.
        Assert.Equal(40D, CDec(Scalar("SELECT UPT FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, patty)))
        ' 5 drinks per 500 of sales is 10 per thousand.
        Assert.Equal(10D, CDec(Scalar("SELECT UPT FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, drink)))
        UseSettings("AutoStartAutoUpdateUPT", "True")
        ' A new instance reads the setting and reports that it starts automatically.
        Assert.True(New TaskAutoUpdateUPT().AutoMode)
    End Sub

    <Fact>
    Public Sub UpdateNewItemFlagClearsTheFlagOfItemsOlderThanTheConfiguredDays()
        ' A global limit of 30 days for the new-item flag.
        SetValue("tbConfiguration", "ConfigurationKey", "NewItemDays", 0, "30")
        Dim store = NewStore()
        ' Introduced 40 days ago, past the limit, and 5 days ago, inside it.
        Dim old = NewItem(store, "Old", "NewItem = true, IntroductionDate = now() - interval '40 days'"), recent = NewItem(store, "Recent", "NewItem = true, IntroductionDate = now() - interval '5 days'")

        Assert.Equal(0, RunTask("TaskUpdateNewItemFlagForEntityItem", "AutoUpdateNewItemFlagForEntityItem"))

        Assert.Equal(False, Scalar("SELECT NewItem FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, old))
        Assert.Equal(True, Scalar("SELECT NewItem FROM tbEntityItem WHERE EntityID = @p0 AND ItemID = @p1", store, recent))
    End Sub
End Class
