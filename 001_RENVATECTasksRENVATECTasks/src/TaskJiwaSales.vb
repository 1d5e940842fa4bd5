' Runs a scheduled task that copies site sales figures from the local services into an external
' SQL Server database through stored procedures. ProcessTask marks the task running, opens the
' shared connectionJiwa connection and then runs three passes in order: a recheck of daily sales
' for the previous two weeks, which can also recompute weekly sales, then pending weekly sales by
' category, then pending weekly transaction totals with speed of service. Each pass finds a debtor
' ID from a site's store number and skips sites that have none. It marks an MX day exported only
' after the external call reports success, so unmarked days and weeks are picked up again on a
' later run. Failures are swallowed per row, so one bad day or week does not stop the rest.
Imports System.Data.SqlClient
Imports Brinofen.Services
Imports Brinofen.Data
Imports Brinofen.Configuration
Imports RENVATEC.Generic.RENVATECMiscFunctions

Public Class TaskJiwaSales
    Inherits Task

    ''' <summary>
    ''' Shared by every stored-procedure call below; it is opened once by ConnectToJiwa and closed
    ''' in ProcessTask's Finally block, so the helper methods must only run between those two
    ''' points.
    ''' </summary>
    Private connectionJiwa As SqlConnection = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    ''' <summary>
    ''' Each step returns early on failure, and the Finally block still runs. SynchroniseSales is
    ''' reached only when both the task lock and the connection succeeded.
    ''' </summary>
    Public Overrides Sub ProcessTask()
        Try

            'Set task as running
            If Not SetTaskRunning() Then Exit Sub

            'Connect to jiwa
            If Not ConnectToJiwa() Then Exit Sub

            'Synchronise sales
            SynchroniseSales()

        Finally
            ' A failure while closing is swallowed so that SetTaskCompleted runs. It also runs
            ' when ConnectToJiwa returned early, but not when SetTaskRunning failed (Err).
            Try
                'Close connections
                If Not connectionJiwa Is Nothing Then connectionJiwa.Close()
            Catch ex As Exception
            End Try

            'Set task completed
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing when the connection string or the open fails, which makes
    ''' ProcessTask skip synchronisation entirely. The field keeps the unopened connection object,
    ''' so the Finally block still calls Close on it.
    ''' </summary>
    Private Function ConnectToJiwa() As Boolean

        'Connect to Jiwa
        Try
            connectionJiwa = New SqlConnection(MxAppSettings.RenletecConnectionString)
            connectionJiwa.Open()

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' The order matters for speed: the daily recheck may already send weekly sales and mark those
    ''' weeks exported through UpdateExistingWeeklySales, so SynchroniseWeeklySales then finds fewer
    ''' pending weeks.
    ''' </summary>
    Private Sub SynchroniseSales()

        SynchroniseDailySales()

        SynchroniseWeeklySales()

        SynchroniseWeeklyTransactions()

    End Sub

    Private Sub SynchroniseDailySales()
        'Check and Update existing Days
        CheckUpdateExistingDailySales()
    End Sub

    Private Sub InsertPendingDailySales()

        'Get pending days
        Dim daySet As DataSet
        Dim netSalesRow As DataRow

        Try

            daySet = MXDayService.GetPendingDaysForAccountsExport()
        Catch ex As Exception
            Exit Sub
        End Try

        Dim prevEntityID As Long = 0
        Dim debtorID As String = ""

        'Add daily sales to Jiwa
        For Each dayRow As DataRow In daySet.Tables(0).Rows

            If prevEntityID <> CLng(dayRow("EntityID")) Then
                prevEntityID = CLng(dayRow("EntityID"))
                debtorID = GetDebtorIDByEntityID(prevEntityID)
            End If

            If debtorID <> "" Then

                Try
                    netSalesRow = TransactionCashDetailService.GetNetSalesByEntityStartDate(prevEntityID, CDate(dayRow("CalendarDay")))

                    If InsertDailySales(debtorID, CDate(dayRow("CalendarDay")), CDbl(netSalesRow("Sales_Excl_GST"))) Then
                        MXDayService.UpdateAccountsExport(CLng(dayRow("MXDayID")), MXDayService.AccountsExportType.DailySales)
                    End If
                Catch ex As Exception
                End Try

            End If

        Next

    End Sub

    ''' <summary>
    ''' Re-sends any day in the previous two-week periods whose local net sales differ from what the
    ''' external database holds, or that it does not hold at all. When any day for a site changed,
    ''' the whole period's weekly category sales for that site are recomputed. If either lookup set
    ''' fails or is Nothing, nothing is checked.
    ''' </summary>
    Private Sub CheckUpdateExistingDailySales()

        'Get pending days
        Dim previousTwoWeekSet As DataSet
        Dim entitySet As DataSet
        Dim daySet As DataSet
        Dim debtorID As String
        Dim presentDailySales As DataRow
        Dim prevailingDailySales As DataRow
        Dim salesHasChanged As Boolean

        Try
            previousTwoWeekSet = PeriodDetailService.GetPreviousTwoWeeks()
            entitySet = EntityService.ListByEntityTypeID(Mx.BusinessObjects.EntityType.RENVATECSite)
            ' Turning a Nothing result into an exception sends both failure cases through the same
            ' early exit.
            If previousTwoWeekSet Is Nothing OrElse entitySet Is Nothing Then Throw New Exception
        Catch ex As Exception
            Exit Sub
        End Try

        'Loop through two week periods
        For Each periodRow As DataRow In previousTwoWeekSet.Tables(0).Rows

            'Loop through sites
            For Each entityRow As DataRow In entitySet.Tables(0).Rows

                'Get days in period for that site
                salesHasChanged = False
                Try
                    daySet = MXDayService.ListByEntityDateRange(CLng(entityRow("EntityID")), CDate(periodRow("iPeriodBegin_dt")), CDate(periodRow("iPeriodEnd_dt")))
                    ' A site with no MX days in the period is skipped, as is one whose lookup
                    ' threw.
                    If Not Mx.Services.ServicesUtility.DataSetHasRows(daySet) Then Throw New Exception
                Catch ex As Exception
                    Continue For
                End Try


                ' The debtor is looked up once per site and period, not once per day. An empty
                ' result means the site is not known externally, and all its days are skipped.
                debtorID = GetDebtorIDByStoreNumber(EvalNull(entityRow("StoreNumber")))
                If debtorID <> "" Then

                    'Loop through days
                    For Each dayRow As DataRow In daySet.Tables(0).Rows

                        'Get the net sales
                        Try
                            presentDailySales = TransactionCashDetailService.GetNetSalesByEntityStartDate(CLng(entityRow("EntityID")), CDate(dayRow("CalendarDay")))
                        Catch ex As Exception
                            ' A failed net-sales lookup skips only that day; the other days of the
                            ' site are still compared.
                            Continue For
                        End Try

                        prevailingDailySales = GetDailySales(debtorID, CDate(dayRow("CalendarDay")))

                        ' Nothing from GetDailySales counts as a missing day and forces an insert.
                        ' The comparison is an exact Double equality between the local
                        ' Sales_Excl_GST and the external Actual column, so any difference at all,
                        ' even in the cents, triggers a re-send.
                        If prevailingDailySales Is Nothing OrElse CDbl(presentDailySales("Sales_Excl_GST")) <> CDbl(prevailingDailySales("Actual")) Then

                            ' Set even when the insert below then fails, so the weekly figures are
                            ' still recomputed for the period.
                            salesHasChanged = True

                            'Insert or update daily sales
                            If InsertDailySales(debtorID, CDate(dayRow("CalendarDay")), CDbl(presentDailySales("Sales_Excl_GST"))) Then
                                'If succesful, mark MX Day as exported
                                MXDayService.UpdateAccountsExport(CLng(dayRow("MXDayID")), MXDayService.AccountsExportType.DailySales)
                            End If

                        End If

                    Next

                    ' Uses the period's own begin and end dates, so the weekly rows are keyed on
                    ' the period end date as the week-ending date.
                    If salesHasChanged Then
                        UpdateExistingWeeklySales(CDate(periodRow("iPeriodBegin_dt")), CDate(periodRow("iPeriodEnd_dt")), CLng(entityRow("EntityID")), debtorID)
                    End If

                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Sends category sales for each week that is pending weekly-sales export. Rows are processed
    ''' in the order returned, and the debtor lookup is cached while consecutive rows share an
    ''' EntityID. For example, three weeks of one site followed by two weeks of another cost two
    ''' lookups instead of five.
    ''' </summary>
    Private Sub SynchroniseWeeklySales()

        'Get pending weeks
        Dim rangeSet As DataSet
        Dim salesSet As DataSet
        Dim prevEntityID As Long = 0
        Dim debtorID As String = ""
        Dim startDate, endDate As DateTime

        Try

            rangeSet = MXDayService.GetPendingWeeksForAccountsExport(MXDayService.AccountsExportType.WeeklySales)
            If rangeSet Is Nothing Then Throw New Exception
        Catch ex As Exception
            Exit Sub
        End Try

        'Add weekly sales to Jiwa
        For Each weekRow As DataRow In rangeSet.Tables(0).Rows

            If prevEntityID <> CLng(weekRow("EntityID")) Then
                prevEntityID = CLng(weekRow("EntityID"))
                debtorID = GetDebtorIDByEntityID(prevEntityID)
            End If

            ' Weeks of a site with no debtor ID are left unmarked, so they stay pending for later
            ' runs.
            If debtorID <> "" Then

                Dim allSalesInserted As Boolean

                'Insert sales for this week
                Try
                    ' Turns the week's calendar start and end into the startDate and endDate that
                    ' are used for the sales query. The outputs are reused across iterations, so a
                    ' failure here skips the week through the Catch block and does not run with
                    ' stale values.
                    MXDayService.GetForCalendarDayRange(prevEntityID, CDate(weekRow("StartDate")), CDate(weekRow("EndDate")), startDate, endDate)
                    salesSet = CalculateWeeklySales(prevEntityID, startDate, endDate)
                    If salesSet Is Nothing Then Throw New Exception
                Catch ex As Exception
                    Continue For
                End Try

                allSalesInserted = True
                ' Stops at the first rejected category and leaves the week unmarked. The
                ' categories already sent for that week are sent again on the next run.
                For Each salesRow As DataRow In salesSet.Tables(0).Rows
                    ' Categories that TranslateCategory maps to 0 are reported as accepted by
                    ' InsertWeeklySales without any call, so unknown groups never block a week
                    ' from being marked.
                    If Not InsertWeeklySales(debtorID, TranslateCategory(EvalNull(salesRow("SalesItemGroup"))), CDate(weekRow("EndDate")), CDbl(salesRow("NetSales"))) Then
                        allSalesInserted = False
                        Exit For
                    End If
                Next

                'If succesful, mark week as exported
                If allSalesInserted Then
                    MXDayService.UpdateAccountsExport(CLng(weekRow("MXDayID")), MXDayService.AccountsExportType.WeeklySales)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Recomputes and re-sends the category sales of one site for a period, then marks the MX day
    ''' on weekEnd as weekly-sales exported. If the MX day for weekEnd cannot be found, nothing is
    ''' sent.
    ''' </summary>
    Private Sub UpdateExistingWeeklySales(ByVal weekStart As DateTime, ByVal weekEnd As DateTime, ByVal entityID As Long, ByVal debtorID As String)

        Dim salesSet As DataSet
        Dim startDate As DateTime
        Dim endDate As DateTime
        Dim mxDayID As Long

        Try
            'Get MxDayID
            MXDayService.GetForCalendarDayRange(entityID, weekStart, weekEnd, startDate, endDate)
            ' The MX day used for marking is the one on the period's end date, matching the
            ' weekEnd passed as the week-ending date below.
            Dim mxDayRow As DataRow = MXDayService.ListAllByCalendarDay(entityID, weekEnd)
            If mxDayRow Is Nothing Then Throw New Exception
            mxDayID = CLng(mxDayRow("MXDayID"))

        Catch ex As Exception
            Exit Sub
        End Try

        'Update weekly sales for that period
        salesSet = CalculateWeeklySales(entityID, startDate, endDate)

        ' Nothing here covers a failed query and also a period whose total or net sales are zero;
        ' in both cases nothing is sent and nothing is marked.
        If Not salesSet Is Nothing Then

            'Update weekly totals; the week is marked exported only if every row is accepted
            Dim allSalesInserted As Boolean = True
            For Each salesRow As DataRow In salesSet.Tables(0).Rows
                If Not InsertWeeklySales(debtorID, TranslateCategory(EvalNull(salesRow("SalesItemGroup"))), weekEnd, CDbl(salesRow("NetSales"))) Then
                    allSalesInserted = False
                    Exit For
                End If
            Next

            'Set accounts export date
            If allSalesInserted Then MXDayService.UpdateAccountsExport(mxDayID, MXDayService.AccountsExportType.WeeklySales)

        End If

    End Sub

    ''' <summary>
    ''' Maps a sales item group name to the external category number. Matching is exact and
    ''' case-sensitive, and any other name, including an empty one, gives 0, which InsertWeeklySales
    ''' then skips.
    ''' </summary>
    Private Function TranslateCategory(ByVal salesItemGroup As String) As Integer

        Select Case salesItemGroup
            Case "Bean"
                Return 1
            Case "Cold Drinks"
                Return 2
            Case "Fresh Food"
                Return 3
            Case "Hot Drinks"
                Return 4
            Case "Merchandise"
                Return 5
            Case "Modifiers"
                Return 6
            Case "Open Item"
                Return 7
            Case "Packaged Tea"
                Return 8
            Case "Undefined"
                Return 9
            Case Else
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' Returns the grouped sales rows with one extra "Open Item" row added, or Nothing when a query
    ''' fails or when either the grouped total or the period net sales is zero.
    ''' </summary>
    Private Function CalculateWeeklySales(ByVal entityID As Long, ByVal startDate As DateTime, ByVal endDate As DateTime) As DataSet

        Dim sales As DataSet
        Dim totalSales As Double
        Dim netSales As Double

        'Track total sales
        Try
            sales = TransactionSalesItemService.GetGroupSalesByEntityDateRange(entityID, startDate, endDate)
            If sales Is Nothing Then Throw New Exception
        Catch ex As Exception
            Return Nothing
        End Try
        totalSales = 0
        For Each salesRow As DataRow In sales.Tables(0).Rows
            ' Sums NetSales over all groups so it can be compared with the cash-side net sales
            ' figure.
            totalSales += CDbl(salesRow("NetSales"))
        Next

        'Get net sales for the period
        Try
            netSales = TransactionCashDetailService.GetNetSalesByEntityDateRange(entityID, startDate, endDate)
        Catch ex As Exception
            Return Nothing
        End Try

        ' A zero on either side is treated as no data for the week, and callers then send nothing.
        If totalSales = 0 OrElse netSales = 0 Then
            Return Nothing
        End If

        'Update open item sales
        sales.Tables(0).Rows.Add(New Object() {"Open Item", totalSales - netSales, 0})

        Return sales

    End Function

    ''' <summary>
    ''' Sends one totals row per pending week: customer count, net, tax and gross sales, and the
    ''' average speed of service. It uses the same consecutive-EntityID caching of the debtor lookup
    ''' as SynchroniseWeeklySales.
    ''' </summary>
    Private Sub SynchroniseWeeklyTransactions()

        'Get pending weeks
        Dim rangeSet As DataSet
        Dim transactionsRow As DataRow
        Dim prevEntityID As Long = 0
        Dim debtorID As String = ""
        Dim startDate, endDate As DateTime

        Try
            rangeSet = MXDayService.GetPendingWeeksForAccountsExport(MXDayService.AccountsExportType.WeeklyTransactions)
            If rangeSet Is Nothing Then Throw New Exception
        Catch ex As Exception
            Exit Sub
        End Try

        'Add weekly transactions to Jiwa
        For Each weekRow As DataRow In rangeSet.Tables(0).Rows

            If prevEntityID <> CLng(weekRow("EntityID")) Then
                prevEntityID = CLng(weekRow("EntityID"))
                debtorID = GetDebtorIDByEntityID(prevEntityID)
            End If

            If debtorID <> "" Then

                'Get transactions totals for the week
                Try
                    MXDayService.GetForCalendarDayRange(prevEntityID, CDate(weekRow("StartDate")), CDate(weekRow("EndDate")), startDate, endDate)
                    transactionsRow = TransactionCashDetailService.GetSalesByEntityDateRange(prevEntityID, startDate, endDate)
                    If transactionsRow Is Nothing Then Throw New Exception
                    ' Must run before InsertWeeklyTransactions, because it writes the
                    ' AvgSpeedOfService value that the insert reads from the same row.
                    CalculateSpeedOfService(prevEntityID, transactionsRow, startDate, endDate)
                Catch ex As Exception
                    Continue For
                End Try

                ' Any failure here leaves the week unmarked, so it is retried on a later run.
                If InsertWeeklyTransactions(debtorID, CDate(weekRow("EndDate")), CInt(transactionsRow("CustomerCount")), CDbl(transactionsRow("NetSales")), CDbl(transactionsRow("Tax")), CDbl(transactionsRow("GrossSales")), CDbl(transactionsRow("AvgSpeedOfService"))) Then

                    'If succesful, mark week as exported
                    MXDayService.UpdateAccountsExport(CLng(weekRow("MXDayID")), MXDayService.AccountsExportType.WeeklyTransactions)

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Adds up the daily transaction counts and service times from GetTotalSpeedOfServiceDetails
    ''' for each day from weekStart onward while the day is before weekEnd. The result is written
    ''' into transactionsRow and not returned.
    ''' </summary>
    Private Sub CalculateSpeedOfService(ByVal entityID As Long, ByVal transactionsRow As DataRow, ByVal weekStart As DateTime, ByVal weekEnd As DateTime)

        ' Dropping the time of day makes the loop step through whole calendar days and pass
        ' midnight dates to the per-day query.
        weekStart = weekStart.Date
        weekEnd = weekEnd.Date

        Dim intCurrentDayTransactionCount As Integer
        Dim intCurrentDayTotalServiceTime As Integer
        Dim intWeeklyTransactionCount As Integer = 0
        Dim intWeekTotalServiceTime As Integer = 0

        Do While weekStart < weekEnd

            GetTotalSpeedOfServiceDetails(entityID, weekStart, intCurrentDayTransactionCount, intCurrentDayTotalServiceTime)

            intWeeklyTransactionCount += intCurrentDayTransactionCount

            intWeekTotalServiceTime += intCurrentDayTotalServiceTime

            weekStart = weekStart.AddDays(1)

        Loop

        ' This is a weighted average: total service time over total transactions for the whole
        ' week. For example, 600 over 40 transactions gives 15, not the mean of the daily
        ' averages. A week with no service times gives 0.
        transactionsRow("AvgSpeedOfService") = If(intWeeklyTransactionCount = 0, 0, intWeekTotalServiceTime / intWeeklyTransactionCount)

    End Sub

    ''' <summary>
    ''' Gives the totals for one day through the ByRef arguments by summing the TransactionCount and
    ''' DeliveryTime columns over all rows the report returns.
    ''' </summary>
    Private Sub GetTotalSpeedOfServiceDetails(ByVal entityID As Long, ByVal currentDate As DateTime, ByRef transactionCount As Integer, ByRef totalServiceTime As Integer)

        'Populate the values in case a Exception is occured
        transactionCount = 0
        ' Zeroing the values before the query means a failed or empty day adds nothing to the
        ' weekly totals. Otherwise the caller would add in the previous day's values again.
        totalServiceTime = 0

        Dim deliveryTimeRangedSet As DataSet

        Try

            deliveryTimeRangedSet = ReportDataService.GetSpeedOfServiceByDate(entityID, currentDate)

            ' A day with no rows takes the same early exit as a failed query and leaves both
            ' values at zero.
            If (Not ServicesUtility.DataSetHasRows(deliveryTimeRangedSet)) Then

                Throw New Exception
            End If

        Catch ex As Exception
            Exit Sub
        End Try


        For Each deliveryTimeRow As DataRow In deliveryTimeRangedSet.Tables(0).Rows

            transactionCount = transactionCount + CInt(deliveryTimeRow("TransactionCount"))
            totalServiceTime = totalServiceTime + CInt(deliveryTimeRow("DeliveryTime"))

        Next

    End Sub

    ''' <summary>
    ''' Resolves the debtor ID through the entity's store number. It returns an empty string when
    ''' the entity is missing or the lookup throws, and callers treat an empty string as the signal
    ''' to skip the site.
    ''' </summary>
    Private Function GetDebtorIDByEntityID(ByVal entityID As Long) As String

        Dim jiwaCode As String

        Try

            Dim entityRow As DataRow = EntityService.GetByEntityID_Row(entityID)
            If entityRow Is Nothing Then Throw New Exception

            jiwaCode = GetDebtorIDByStoreNumber(EvalNull(entityRow("StoreNumber")))

        Catch ex As Exception
            jiwaCode = ""
        End Try

        Return jiwaCode

    End Function

    ''' <summary>
    ''' Sends one week's transaction totals. Success requires the procedure's return value to be 0;
    ''' any other return value, or an exception, gives False and leaves the week pending.
    ''' </summary>
    Private Function InsertWeeklyTransactions(ByVal debtorID As String, ByVal weekendDate As DateTime, ByVal customerCount As Integer, ByVal netSales As Double, ByVal tax As Double, ByVal grossSales As Double, ByVal serviceSpeed As Double) As Boolean

        Dim com As New SqlCommand("usp_AddToWebTrans_Mx", connectionJiwa)
        ' The timeout of 1200 seconds (20 minutes) is the same for every external call in this
        ' class.
        com.CommandTimeout = 1200
        com.CommandType = Data.CommandType.StoredProcedure
        com.Parameters.Add(New SqlParameter("@DebtorID", debtorID))
        com.Parameters.Add(New SqlParameter("@WeekendDate", weekendDate))
        com.Parameters.Add(New SqlParameter("@Num", customerCount))
        com.Parameters.Add(New SqlParameter("@WeekTotalNetSales", netSales))
        com.Parameters.Add(New SqlParameter("@GST", tax))
        com.Parameters.Add(New SqlParameter("@GrossSales", grossSales))
        com.Parameters.Add(New SqlParameter("@ServiceSpeed", serviceSpeed))
        Dim errorParam As New SqlParameter("@ErrorCode", Data.SqlDbType.TinyInt)
        ' The error code is read from the procedure's RETURN value and not from an output
        ' parameter, so it is available only after ExecuteNonQuery completes.
        errorParam.Direction = Data.ParameterDirection.ReturnValue
        com.Parameters.Add(errorParam)

        Try
            ' Logs the call before running it, logs the result only after a successful execution,
            ' and logs the exception with the command on failure.
            ExternalDbFunctions.LogExternalCall(com)
            com.ExecuteNonQuery()
            ExternalDbFunctions.LogExternalCallResult(com)

            Return CInt(com.Parameters("@ErrorCode").Value) = 0
        Catch ex As Exception
            ExternalDbFunctions.LogException(com, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A category of 0 returns True without touching the database. This lets unmapped groups pass
    ''' the all-rows-accepted checks in both weekly paths.
    ''' </summary>
    Private Function InsertWeeklySales(ByVal debtorID As String, ByVal categoryNumber As Integer, ByVal weekendDate As DateTime, ByVal netSales As Double) As Boolean

        If categoryNumber = 0 Then
            Return True
        End If

        Dim com As New SqlCommand("usp_AddToWeekly_Mx", connectionJiwa)
        com.CommandTimeout = 1200
        com.CommandType = Data.CommandType.StoredProcedure
        com.Parameters.Add(New SqlParameter("@DebtorID", debtorID))
        com.Parameters.Add(New SqlParameter("@CategoryNo", categoryNumber))
        com.Parameters.Add(New SqlParameter("@WeekendDate", weekendDate))
        com.Parameters.Add(New SqlParameter("@WeekTotalNetSales", netSales))
        Dim errorParam As New SqlParameter("@ErrorCode", Data.SqlDbType.TinyInt)
        errorParam.Direction = Data.ParameterDirection.ReturnValue
        com.Parameters.Add(errorParam)

        Try
            ExternalDbFunctions.LogExternalCall(com)
            com.ExecuteNonQuery()
            ExternalDbFunctions.LogExternalCallResult(com)

            ' A return value other than 0 gives False, which stops the caller's category loop and
            ' keeps the week pending.
            Return CInt(com.Parameters("@ErrorCode").Value) = 0
        Catch ex As Exception
            ExternalDbFunctions.LogException(com, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends one day's net sales, excluding GST, for a debtor. Both the daily recheck and the
    ''' pending-day path mark the MX day exported only when this returns True.
    ''' </summary>
    Private Function InsertDailySales(ByVal debtorID As String, ByVal dailyDate As DateTime, ByVal netSales As Double) As Boolean

        Dim com As New SqlCommand("usp_AddToDaily_Mx", connectionJiwa)
        com.CommandTimeout = 1200
        com.CommandType = Data.CommandType.StoredProcedure
        com.Parameters.Add(New SqlParameter("@DebtorID", debtorID))
        com.Parameters.Add(New SqlParameter("@DailyDate", dailyDate))
        com.Parameters.Add(New SqlParameter("@NetSales", netSales))
        Dim errorParam As New SqlParameter("@ErrorCode", Data.SqlDbType.TinyInt)
        errorParam.Direction = Data.ParameterDirection.ReturnValue
        com.Parameters.Add(errorParam)

        Try
            ExternalDbFunctions.LogExternalCall(com)
            com.ExecuteNonQuery()
            ExternalDbFunctions.LogExternalCallResult(com)

            Return CInt(com.Parameters("@ErrorCode").Value) = 0
        Catch ex As Exception
            ExternalDbFunctions.LogException(com, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the debtor ID from a VarChar(20) output parameter. The result of EvalNull on that
    ''' value is returned as is, and an empty string is returned when the call throws, so callers
    ''' cannot tell a failed lookup from an unknown store.
    ''' </summary>
    Private Function GetDebtorIDByStoreNumber(ByVal storeNumber As String) As String

        Dim com As New SqlCommand("usp_Mx_GetDebtorFromStoreNo", connectionJiwa)
        com.CommandTimeout = 1200
        com.CommandType = Data.CommandType.StoredProcedure
        com.Parameters.Add(New SqlParameter("@StoreNo", storeNumber))
        Dim iDParam As New SqlParameter("@DebtorID", Data.SqlDbType.VarChar, 20)
        iDParam.Direction = Data.ParameterDirection.Output
        com.Parameters.Add(iDParam)

        Try
            ExternalDbFunctions.LogExternalCall(com)
            com.ExecuteNonQuery()
            ExternalDbFunctions.LogExternalCallResult(com)

            Return EvalNull(com.Parameters("@DebtorID").Value)
        Catch ex As Exception
            ExternalDbFunctions.LogException(com, ex)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the first row of the daily figures held externally for the debtor and date, or
    ''' Nothing when the query throws. CheckUpdateExistingDailySales treats Nothing as a day that
    ''' still has to be sent.
    ''' </summary>
    Private Function GetDailySales(ByVal debtorID As String, ByVal dailyDate As DateTime) As DataRow

        Dim com As New SqlCommand("usp_GetDaily_Mx", connectionJiwa)
        com.CommandTimeout = 1200
        com.CommandType = Data.CommandType.StoredProcedure
        com.Parameters.Add(New SqlParameter("@DebtorID", debtorID))
        com.Parameters.Add(New SqlParameter("@DailyDate", dailyDate))

        Try
            ExternalDbFunctions.LogExternalCall(com)
            Dim dataAdapter As New SqlDataAdapter(com)
            Dim dailySalesSet As New DataSet
            dataAdapter.Fill(dailySalesSet)

            ExternalDbFunctions.LogExternalCallResult(com)

            Return ServicesUtility.GetFirstRow(dailySalesSet)
        Catch ex As Exception
            ExternalDbFunctions.LogException(com, ex)
            Return Nothing
        End Try

    End Function

End Class
