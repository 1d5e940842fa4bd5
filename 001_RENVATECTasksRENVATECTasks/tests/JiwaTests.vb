Imports System.Data.SqlClient

''' <summary>TaskJiwaSales, TaskJiwaInventory: sales to, products from the Jiwa database (stubs/Jiwa).</summary>
Public Class JiwaTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder. That folder is
    ''' passed both to the Server Manager run and to the task element.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' When the JIWA_CONNECTION environment variable is set, it replaces the loopback default. Run
    ''' hands this same string to the tasks as both of their connection settings, so whatever the
    ''' tasks write is what JiwaScalar reads back.
    ''' </summary>
    Private Shared ReadOnly Jiwa As String = If(Environment.GetEnvironmentVariable("JIWA_CONNECTION"),
        "Data Source=127.0.0.1;Initial Catalog=Jiwa;User ID=renvatec;Password=renvatec")
    Private Const Vendor As String = "Jireh International Pty Ltd"

    ''' <summary>
    ''' Opens a new connection for each call and returns the first column of the first row, or
    ''' Nothing when the statement yields no rows. Callers also use it for inserts and deletes and
    ''' ignore the result.
    ''' </summary>
    Private Shared Function JiwaScalar(ByVal sql As String, ParamArray values() As Object) As Object
        Using conn As New SqlConnection(Jiwa), command As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1
                ' Values are bound by position as @p0, @p1 and so on, so the SQL refers to them by
                ' index. One name may be used more than once, as the debtor insert does with @p0.
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Gives the task a fresh name (the key plus a GUID) so its schedule row cannot clash with
    ''' earlier runs. It then turns on the task's AutoStart setting, schedules it and returns the
    ''' Server Manager's exit code, which every test expects to be 0.
    ''' </summary>
    Private Function Run(ByVal taskClass As String, ByVal key As String) As Integer
        Dim name = key & Guid.NewGuid().ToString("N")
        UseSettings("AutoStart" & key, "True", "RenletecConnectionString", Jiwa, "JirehConnectionString", Jiwa)
        ' A NextStart of now makes the task due on the single pass that follows. The task row is
        ' found by its new name through qryRENVATECTask_GetTask.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)
        Return RunServerManager(Folder, TaskElement(taskClass, key, name, Folder, Folder, "False"))
    End Function

    ''' <summary>
    ''' A site whose store number is its Jiwa debtor (unless withDebtor is False), with a week that
    ''' ended yesterday, a day row each day, and cash sales of 100 (+10 tax) on day 1 and 50 (+5) on day 3.
    ''' </summary>
    Private Function SiteWithWeek(ByVal withDebtor As Boolean) As Integer
        ' "J" plus 12 hex digits keeps store numbers unique across runs. The same value becomes
        ' the Jiwa DebtorID, which is how Debtor finds the rows the task wrote.
        Dim store = "J" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim entity = CInt(Scalar("INSERT INTO tbEntity (StoreNumber, EntityTypeID, Country) VALUES (@p0, 1, 'New Zealand') RETURNING EntityID", store))
        If withDebtor Then JiwaScalar("INSERT INTO Debtors VALUES (@p0, @p0)", store)
        ' The period row is added only when none ending yesterday exists, so all sites created on
        ' the same day share one period.
        Scalar("INSERT INTO tbPeriodDetail (iPeriodBegin_dt, iPeriodEnd_dt) SELECT current_date - 7, current_date - 1 WHERE NOT EXISTS (SELECT 1 FROM tbPeriodDetail WHERE iPeriodEnd_dt = current_date - 1)")
        Scalar("INSERT INTO tbWeek (EntityID, StartDate, EndDate) VALUES (@p0, current_date - 7, current_date - 1)", entity)
        ' generate_series from seven days ago to yesterday yields seven days, each running from
        ' midnight to the next midnight. This is where the count of 7 in the daily and weekly
        ' results comes from.
        Scalar("INSERT INTO tbMXDay (EntityID, CalendarDay, StartTime, EndTime) SELECT @p0, t::date, t, t + interval '1 day' " &
               "FROM generate_series(current_date - 7, current_date - 1, interval '1 day') t", entity)
        ' Day 1 is current_date - 7 and day 3 is current_date - 5. Customers 5 + 2, net 100 + 50
        ' and tax 10 + 5 give the totals the weekly assertions expect.
        Scalar("INSERT INTO tbTransactionCashDetail (EntityID, TransactionDate, CustomerCount, NetSales, Tax) " &
               "VALUES (@p0, current_date - 7 + time '10:00', 5, 100, 10), (@p0, current_date - 5 + time '12:00', 2, 50, 5)", entity)
        Return entity
    End Function

    Private Function Debtor(ByVal entity As Integer) As String
        Return CStr(Scalar("SELECT StoreNumber FROM tbEntity WHERE EntityID = @p0", entity))
    End Function

    <Fact>
    Public Sub DaysAndWeeksReachTheDebtorAndAreMarkedExported()
        Dim entity = SiteWithWeek(True)
        ' Group sales of 90 and 60 feed the category totals checked below, and their sum matches
        ' the cash net of 150.
        Scalar("INSERT INTO tbTransactionSalesItem (EntityID, TransactionDate, SalesItemGroup, Quantity, NetSales) " &
               "VALUES (@p0, current_date - 7 + time '10:00', 'Hot Drinks', 20, 90), (@p0, current_date - 5 + time '12:00', 'Fresh Food', 6, 60)", entity)
        ' Two service times on day 1, 100 and 140, average to the ServiceSpeed of 120 expected in
        ' WebTrans.
        Scalar("INSERT INTO tbSpeedOfService (EntityID, ServiceDate, DeliveryTime) VALUES (@p0, current_date - 7 + time '10:00', 100), (@p0, current_date - 7 + time '10:05', 140)", entity)

        Assert.Equal(0, Run("TaskJiwaSales", "JiwaSales"))

        ' Seven daily rows are expected, one per day row including days without sales, and their
        ' Actual sums to 100 + 50 = 150.00.
        Assert.Equal("7 150.00", JiwaScalar("SELECT count(*) || ' ' || sum(Actual) FROM DailySales WHERE DebtorID = @p0", Debtor(entity)))
        ' Fresh Food's 60 is expected under category 3 and Hot Drinks' 90 under category 4;
        ' category 7 is left out of the comparison.
        Assert.Equal("3:60.00 4:90.00", JiwaScalar("SELECT string_agg(CategoryNo || ':' || NetSales, ' ' ORDER BY CategoryNo) FROM WeeklySales WHERE DebtorID = @p0 AND CategoryNo <> 7", Debtor(entity)))
        ' Num 7 = 5 + 2 customers, NetSales 150, GST 10 + 5 = 15, GrossSales 150 + 15 = 165,
        ' ServiceSpeed (100 + 140) / 2 = 120, all on the week ending yesterday.
        Assert.Equal("7 150.00 15.00 165.00 120", JiwaScalar("SELECT concat_ws(' ', Num, NetSales, GST, GrossSales, ServiceSpeed) FROM WebTrans WHERE DebtorID = @p0 AND WeekendDate = current_date - 1", Debtor(entity)))
        ' All seven day rows get a daily export mark, but only one row carries each weekly mark.
        Assert.Equal("7 1 1", Scalar("SELECT count(DailySalesExported) || ' ' || count(WeeklySalesExported) || ' ' || count(WeeklyTransactionsExported) FROM tbMXDay WHERE EntityID = @p0", entity))
    End Sub

    <Fact>
    Public Sub AWeekWithoutServiceTimesSendsSpeedZeroAndASiteWithoutDebtorStaysPending()
        Dim entity = SiteWithWeek(True), noDebtor = SiteWithWeek(False)

        Assert.Equal(0, Run("TaskJiwaSales", "JiwaSales"))

        ' With no tbSpeedOfService rows the week is still sent, with a speed of 0, and the site's
        ' weekly mark is set.
        Assert.Equal(0.0, CDbl(JiwaScalar("SELECT ServiceSpeed FROM WebTrans WHERE DebtorID = @p0", Debtor(entity))))
        Assert.Equal(1, CInt(Scalar("SELECT count(WeeklyTransactionsExported) FROM tbMXDay WHERE EntityID = @p0", entity)))
        ' A site whose store number has no Jiwa debtor gets no export marks at all, so its days
        ' stay open for a later run, and the pass still exits 0.
        Assert.Equal("0 0 0", Scalar("SELECT count(DailySalesExported) || ' ' || count(WeeklySalesExported) || ' ' || count(WeeklyTransactionsExported) FROM tbMXDay WHERE EntityID = @p0", noDebtor))
    End Sub

    <Fact>
    Public Sub TheProductListBecomesItemsVendorItemsAndCostsAtAustralianStores()
        Dim code = "JW" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' The vendor row is created only if missing and then found by name with min, so duplicates
        ' left by earlier runs do not matter.
        Scalar("INSERT INTO tbVendor (VendorName) SELECT @p0::varchar WHERE NOT EXISTS (SELECT 1 FROM tbVendor WHERE VendorName = @p0)", Vendor)
        Dim vendorID = CInt(Scalar("SELECT min(VendorID) FROM tbVendor WHERE VendorName = @p0", Vendor))
        Dim entity = CInt(Scalar("INSERT INTO tbEntity (StoreNumber, Country) VALUES (@p0, 'Australia') RETURNING EntityID", code))
        Dim known = CInt(Scalar("INSERT INTO tbItem (ItemCode) VALUES (@p0) RETURNING ItemID", code & "A"))
        Dim stale = CInt(Scalar("INSERT INTO tbItem (ItemCode) VALUES (@p0) RETURNING ItemID", code & "X"))
        ' The known item starts unused with zero costs, so the assertions can see the import raise
        ' them.
        Scalar("INSERT INTO tbEntityItem (EntityID, ItemID, InUse, InventoryUnitCost) VALUES (@p0, @p1, false, 0)", entity, known)
        Scalar("INSERT INTO tbEntitySalesItem (EntityID, SalesItemID, Cost) VALUES (@p0, @p1, 0)", entity, Scalar("INSERT INTO tbSalesItem (ItemID) VALUES (@p0) RETURNING SalesItemID", known))
        Scalar("INSERT INTO tbVendorItem (VendorID, ItemID) VALUES (@p0, @p1)", vendorID, stale)
        Scalar("INSERT INTO tbVendorEntityItem (VendorID, EntityID, ItemID) VALUES (@p0, @p1, @p2)", vendorID, entity, stale)
        ' Emptying Products leaves only this test's two products for the task to import: A, which
        ' already has a tbItem row, and B, which does not.
        JiwaScalar("DELETE FROM Products")
        JiwaScalar("INSERT INTO Products VALUES (@p0, 'Chai 1kg', 'BAG', 12.5, 1, '7'), (@p1, 'Cups', 'CTN', 30, 0, '3')", code & "A", code & "B")

        Assert.Equal(0, Run("TaskJiwaInventory", "JiwaInventory"))

        ' A's description, unit, cost of 12.5 and taxable flag come from its Jiwa row. Its Jiwa
        ' group '7' is expected to arrive as GroupID 6, while B's '3' arrives as 3.
        Assert.Equal("Chai 1kg BAG 12.5000 1 6", Scalar("SELECT concat_ws(' ', Description, PurchaseUnit, InventoryUnitCost, TaxableFlag, GroupID) FROM tbItem WHERE ItemID = @p0", known))
        ' B had no tbItem row before the run, so the import creates one and fills SalesUnit from
        ' the Jiwa unit.
        Assert.Equal("Cups CTN 30.0000 0 3", Scalar("SELECT concat_ws(' ', Description, SalesUnit, InventoryUnitCost, TaxableFlag, GroupID) FROM tbItem WHERE ItemCode = @p0", code & "B"))
        ' Each imported item gets a vendor item under the shared vendor, with a code ending in the
        ' item's letter and the Jiwa cost as its purchase price.
        Assert.Equal("A:A:12.5000 B:B:30.0000", Scalar("SELECT string_agg(right(i.ItemCode, 1) || ':' || right(v.VendorCode, 1) || ':' || v.PurchasePrice, ' ' ORDER BY i.ItemCode) " &
                                                      "FROM tbVendorItem v JOIN tbItem i ON i.ItemID = v.ItemID WHERE v.VendorID = @p0 AND i.ItemCode LIKE @p1", vendorID, code & "%"))
        Assert.Equal("A:BAG:12.5000 B:CTN:30.0000", Scalar("SELECT string_agg(right(i.ItemCode, 1) || ':' || v.PurchaseUnit || ':' || v.PurchasePrice, ' ' ORDER BY i.ItemCode) " &
                                                           "FROM tbVendorEntityItem v JOIN tbItem i ON i.ItemID = v.ItemID WHERE v.VendorID = @p0 AND v.EntityID = @p1", vendorID, entity))
        ' At the Australian store the existing entity item is switched to in use, and both its
        ' inventory cost and its sales item cost become 12.5.
        Assert.Equal("1 12.5000 12.5000", Scalar("SELECT concat_ws(' ', e.InUse::int, e.InventoryUnitCost, s.Cost) FROM tbEntityItem e JOIN tbSalesItem i USING (ItemID) JOIN tbEntitySalesItem s ON s.SalesItemID = i.SalesItemID AND s.EntityID = e.EntityID WHERE e.EntityID = @p0", entity))
    End Sub
End Class
