Imports System.Messaging
Imports Brinofen.MessageQueuing
Imports Brinofen.MessageQueuing.Interfaces
Imports Brinofen.MessageQueuing.Queues
Imports Brinofen.Services.BaseSystem.Queues

''' <summary>
''' TaskPolling, TaskPollingQueue, TaskPAN5500, TaskPanasonic, TaskSpeedOfServiceTimer:
''' POS files to queue messages, messages to polled data, polled data to
''' sales. Needs rabbitmq-server on this machine.
''' </summary>
Public Class PollingTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own folder, store
    ''' number and queue number, and leftovers from other tests or earlier runs do not collide with
    ''' it.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' Random.Next excludes its upper bound, so Entity falls in 100000 to 899999; tests also use
    ''' Entity + 1, + 2 and + 4 as further store IDs, and these stay six digits.
    ''' </summary>
    Private ReadOnly Entity As Integer = New Random().Next(100000, 900000)
    ''' <summary>
    ''' Picks the queue number each test sends to and drains from. The same number is used with
    ''' several MxQueueType values, which name different queues.
    ''' </summary>
    Private ReadOnly QueueNo As Integer = New Random().Next(1000, 999999)

    ''' <summary>
    ''' Seeds the store shared by the tests: tbEntity gets StoreNumber "N" &amp; Entity, which the
    ''' Panasonic report must quote. tbPollConfiguration maps the store to the PAN5500 register with
    ''' POSStoreCode "S" &amp; Entity, the folder name that TaskPAN5500 reads.
    ''' </summary>
    Public Sub New()
        UseSettings()
        ' ON CONFLICT DO NOTHING lets every test instance run this seed against a database that
        ' already holds these register types.
        Scalar("INSERT INTO tbPollPOS (RegisterType) VALUES ('PAN5500'), ('PANASONIC') ON CONFLICT DO NOTHING")
        Scalar("INSERT INTO tbEntity (EntityID, StoreNumber) VALUES (@p0, @p1)", Entity, "N" & Entity)
        ' The PollPOSID is looked up by RegisterType rather than written in, so the row follows
        ' whatever ID the seed row got.
        Scalar("INSERT INTO tbPollConfiguration (EntityID, PollPOSID, POSStoreCode) SELECT @p0, PollPOSID, @p1 FROM tbPollPOS WHERE RegisterType = 'PAN5500'", Entity, "S" & Entity)
    End Sub

    ''' <summary>
    ''' Schedules a uniquely named task as due now and runs one Server Manager pass of it, returning
    ''' the exit code. The task arguments are the name, Folder twice and "False", followed by the
    ''' test's own arguments.
    ''' </summary>
    Private Function Run(ByVal taskClass As String, ByVal key As String, ParamArray args() As String) As Integer
        ' The "N" format is 32 hex digits with no hyphens, so each call gets a task name that no
        ' earlier schedule row uses.
        Dim name = key & Guid.NewGuid().ToString("N")
        ' The doubled quotes give the quoted column name "TaskNameId" from the query function's
        ' result. The schedule row must exist before RunServerManager, or the task is not due.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)
        Return RunServerManager(Folder, TaskElement(taskClass, key, {name, Folder, Folder, "False"}.Concat(args).ToArray()))
    End Function

    ''' <summary>The messages on a queue, taken off it.</summary>
    Private Shared Function Drain(ByVal queue As MxMessageQueue(Of mxPolledData_Message)) As List(Of DataTable)
        ' The loop stops at the first False from ReceiveNextAndLeave. Each message is read with
        ' the message left on the queue, then removed with PurgeMessage, so a message is taken off
        ' only after its table has been kept.
        Dim tables As New List(Of DataTable), msg As mxPolledData_Message = Nothing, raw As Message = Nothing
        While queue.ReceiveNextAndLeave(msg, 1, raw)
            tables.Add(msg.GetTransaction().Tables(0))
            queue.PurgeMessage(raw)
        End While
        Return tables
    End Function

    ''' <summary>
    ''' Flattens each row to "RecordType|RecordSubType|PLUCode|count|amount" so a whole message can
    ''' be compared with one array. Null fields join as empty text, as in "H|||12|345.6".
    ''' </summary>
    Private Shared Function Rows(ByVal table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("RecordType"), r("RecordSubType"), r("PLUCode"), CDec(r("PollCount")), CDec(r("PollAmount")))).ToArray()
    End Function

    ''' <summary>
    ''' Builds the one-table DataSet a polled-data message carries. Each argument row gives the
    ''' first six columns. Concat appends Entity and Nothing, and Take(8) keeps eight values, so
    ''' {"I", "2024-03-15 12:30", "COKE", 2, 5.5, 7} becomes TransactionId 7, EntityId Entity,
    ''' CustomerID null.
    ''' </summary>
    Private Function Polled(ByVal ParamArray rows()() As Object) As DataSet
        Dim table As New DataTable
        ' Columns.Add with only a name makes String columns, so numbers and dates travel as text.
        For Each column In {"RecordType", "PollDate", "PLUCode", "PollCount", "PollAmount", "TransactionId", "EntityId", "CustomerID"}
            table.Columns.Add(column)
        Next
        For Each row In rows
            table.Rows.Add(row.Concat({Entity, Nothing}).Take(8).ToArray())
        Next
        Dim ds As New DataSet
        ds.Tables.Add(table)
        Return ds
    End Function

    <Fact>
    Public Sub TheQueueTaskWritesEachKindOfMessageAndMovesABadOneToItsErrorQueue()
        ' Sends to the Default queue for QueueNo: one foreign message, good and bad-dated sales,
        ' two summaries for one date, good and bad-dated inventory, and attendance messages for
        ' two stores.
        Dim queue As New MxMessageQueue(Of IMxMessage)(MxQueueType.Default, QueueNo)
        Dim labourEntity = Entity + 1
        Scalar("INSERT INTO tbCustomisation VALUES ('TaskPollingMaxRunTime', 0, '1') ON CONFLICT DO NOTHING")
        Scalar("INSERT INTO tbConfiguration VALUES ('Version', @p0, '2')", labourEntity)
        ' Error queues outlive a test run, so their counts are read first and the assertions below
        ' check only this run's increase.
        Dim errors = MessageUtility.CountMessageQueue(queue.ErrorQueueName(New mxPolledData_Message))
        Dim inventoryErrors = MessageUtility.CountMessageQueue(queue.ErrorQueueName(New MxPolledData_Inventory_Message))
        ' Sends a plain string through System.Messaging rather than an IMxMessage; the first
        ' assertion after the run expects it to be the one message left on the queue.
        Using raw As New MessageQueue(queue.QueueName)
            raw.Send("no message of ours", "t")
        End Using
        queue.Send(New mxPolledData_Message(Polled({"I", "2024-03-15 12:30", "COKE", 2, 5.5, 7}), "PAN5500", 1, "x"), "t")
        ' "no date" cannot be read as a date; this message is expected in the error queue of its
        ' own message type.
        queue.Send(New mxPolledData_Message(Polled({"I", "no date", "COKE", 1, 1, 8}), "PAN5500", 1, "x"), "t")
        ' Two summaries for the same store and date, 10 then 20. The later one is expected to
        ' replace the earlier, so the stored sum is 20, not 30.
        For Each amount In {10, 20}
            queue.Send(New MxPolledData_Summary_Message(Polled({"F", "2024-03-15", "NET SALE", 1, amount, 0}), "PAN5500", 1, "x"), "t")
        Next
        queue.Send(New MxPolledData_Inventory_Message(Polled({"I", "2024-03-15 12:30", "FRIES", 3, 6, 0}, {"F", "2024-03-15 12:30", "CASH", 1, 6, 0}), "PAN5500", 1, "x"), "t")
        queue.Send(New MxPolledData_Inventory_Message(Polled({"I", "no date", "PIE", 1, 1, 0}), "PAN5500", 1, "x"), "t")
        queue.Send(New mxPolledData_TA_Message With {.EntityId = Entity, .AttendanceType = "I", .ClerkId = 5, .PolledDate = #3/15/2024 9:00:00 AM#}, "t")
        ' For labourEntity, the "I" message is expected to give one tbTimePunch row, and a tip of
        ' 4.5 equal to the PayRate is expected in tbEmployeeTip.
        For Each type In {"I", "P"}
            queue.Send(New mxPolledData_TA_Message With {.EntityId = labourEntity, .AttendanceType = type, .ClerkId = 6, .PayRate = 4.5D, .PolledDate = #3/15/2024 9:00:00 AM#}, "t")
        Next
        UseSettings("AutoStartPollingQueue", "True")

        Assert.Equal(0, Run("TaskPollingQueue", "PollingQueue", "Sales", queue.QueueName, "1", "False", "True", "2", "x", "1", "True"))

        Assert.Equal(1L, MessageUtility.CountMessageQueue(queue.QueueName))
        Assert.Equal(errors + 1, MessageUtility.CountMessageQueue(queue.ErrorQueueName(New mxPolledData_Message)))
        Assert.Equal(inventoryErrors + 1, MessageUtility.CountMessageQueue(queue.ErrorQueueName(New MxPolledData_Inventory_Message)))
        Assert.Equal("COKE 2 5.5", Scalar("SELECT string_agg(PollItem || ' ' || Quantity::float || ' ' || Amount::float, ',') FROM tbPolledData WHERE EntityID = @p0", Entity))
        Assert.Equal(20, CInt(Scalar("SELECT sum(Amount) FROM tbPolledSummary WHERE EntityID = @p0 AND SummaryDate = '2024-03-15'", Entity)))
        Assert.Equal("FRIES", Scalar("SELECT string_agg(PLUCode, ',') FROM tbInventorySales WHERE EntityID = @p0", Entity))
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbAttendance WHERE EntityID = @p0 AND ClerkID = 5", Entity)))
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbTimePunch WHERE EntityID = @p0", labourEntity)))
        Assert.Equal(4.5, CDbl(Scalar("SELECT Amount FROM tbEmployeeTip WHERE EntityID = @p0", labourEntity)))
        ' The token name is the lower-cased machine name followed by the queue name without its
        ' leading ".". For example, ".\private$\..." on host "Box" becomes "box\private$\...", and
        ' no token may remain for it.
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbQueueToken WHERE QueueName = @p0", Environment.MachineName.Trim().ToLower() & queue.QueueName.Substring(1))))
    End Sub

    <Fact>
    Public Sub QueuesAreNamedByTheirPathsInLowerCase()
        ' A DIRECT=TCP format name yields its path only, lower-cased. The plain name "Sales"
        ' becomes a local DIRECT=OS path, and a Session queue numbered 3 becomes
        ' ".\private$\mxsession-3".
        Assert.Equal("10.1.1.1\private$\sales", New MxMessageQueue(Of IMxMessage)("FormatName:DIRECT=TCP:10.1.1.1\private$\Sales").QueueName)
        Assert.Equal("DIRECT=OS:.\private$\sales", New MxMessageQueue(Of IMxMessage)("Sales").FormatName)
        Assert.Equal(".\private$\mxsession-3", New MxMessageQueue(Of IMxMessage)(MxQueueType.Session, 3).QueueName)
    End Sub

    <Fact>
    Public Sub PAN5500SendsEachRegisterFileAndJournalTransactionAndArchivesThem()
        ' The first two stores each get a register file and a journal with two transactions:
        ' 012813-1 with a BIG MAC line, and 012814-4 with a COKE line.
        For Each store In {"S" & Entity, "S" & Entity + 2}
            Dim dir = Directory.CreateDirectory(Path.Combine(Folder, store)).FullName
            ' Expected rows: NET SALE gives the H row (12, 345.6), CASH TD 1234 a Payment row, and
            ' CHARITY with no amount a DiscountTotal row of 0. TXBL IN and M/M DISC give no row.
            File.WriteAllText(Path.Combine(dir, "0101ABCR.TXT"), "NET SALE,12,345.60" & vbLf & "CASH TD 1234,5,100.00" & vbLf & "TXBL IN,1,2" & vbLf & "M/M DISC,2,3.00" & vbLf & "CHARITY,1")
            File.WriteAllText(Path.Combine(dir, "0315ejv_POS.csv"), "T,012813-1,2024-03-15 12:30:00,DRIVE THRU,15.50,0.50,CASH,16.00" & vbLf &
                "TR,012813-1,2,BIG MAC,9.00" & vbLf & "T,012814-4,2024-03-15 12:31:00,IN,5.00,0,CASH,5.00" & vbLf & "TR,012814-4,1,COKE,5.00")
        Next
        ' The third store has one well-formed journal and one whose transaction number 3000000000
        ' exceeds Int32.MaxValue. That second file is expected to end up in its Errors folder.
        Dim third = Directory.CreateDirectory(Path.Combine(Folder, "S" & Entity + 4)).FullName
        File.WriteAllText(Path.Combine(third, "0315ejv_POS.csv"), "T,012813-1,2024-03-15 12:30:00,DRIVE THRU,15.50,0.50,CASH,16.00")
        File.WriteAllText(Path.Combine(third, "0316ejv_POS.csv"), "T,3000000000-1,2024-03-16 12:31:00,IN,1.00,0,CASH,1.00")
        For Each n In {2, 4}
            Scalar("INSERT INTO tbPollConfiguration (EntityID, PollPOSID, POSStoreCode) SELECT @p0, PollPOSID, @p1 FROM tbPollPOS WHERE RegisterType = 'PAN5500'", Entity + n, "S" & Entity + n)
        Next
        Scalar("INSERT INTO tbPollPOSRegister (EntityID, PollPOSID, RegisterID, RegisterPosition) SELECT @p0, PollPOSID, 4, 'Order Taker' FROM tbPollPOS WHERE RegisterType = 'PAN5500'", Entity)
        UseSettings("AutoStartPAN5500", "True")

        Assert.Equal(0, Run("TaskPAN5500", "PAN5500", "PAN", Folder, QueueNo.ToString(), "True", "False", "True", "2", "False", "True"))

        Dim sent = Drain(New MxMessageQueue(Of mxPolledData_Message)(MxQueueType.Transactional, QueueNo))
        ' Six messages come from a register file plus two journal transactions for each of the
        ' first two stores; the third store sends none. Its 0315 file is still one of the five
        ' archived files counted below.
        Assert.Equal(6, sent.Count)
        Dim register = sent.First(Function(t) CStr(t.Rows(0)("EntityId")) = CStr(Entity))
        Assert.Equal({"H|||12|345.6", "F|Payment|CASH TD 1234|5|100", "F|DiscountTotal|CHARITY|1|0"}, Rows(register))
        ' The register's TransactionId is the current year followed by the "0101" that starts its
        ' file name.
        Assert.Equal(Date.Today.Year & "0101", CStr(register.Rows(0)("TransactionId")))
        Dim journal = sent.Where(Function(t) CStr(t.Rows(0)("RecordType")) = "H" AndAlso CStr(t.Rows(0)("PLUCode")) <> "").ToList()
        Assert.Equal(4, journal.Count)
        Assert.Equal({"H||DRIVE THRU|0|0", "F|TransactionTotal|DRIVE THRU|1|15.5", "F|Discount|DRIVE THRU|1|0.5", "I||BIG MAC|2|9"},
                     Rows(journal.First(Function(t) CStr(t.Rows(0)("EntityId")) = CStr(Entity))))
        ' Checks the asserted TransactionId, RegisterId and Flag values of the first journal
        ' message; TransactionId is "12813", without the leading zero of 012813-1.
        Assert.Equal({"12813", "3", "2"}, {"TransactionId", "RegisterId", "Flag"}.Select(Function(c) CStr(journal(0).Rows(0)(c))))
        Assert.Equal(5, Directory.GetFiles(Folder, "*", SearchOption.AllDirectories).Count(Function(f) f.Contains(Path.DirectorySeparatorChar & "Archive" & Path.DirectorySeparatorChar)))
        Assert.Single(Directory.GetFiles(Path.Combine(third, "Errors"), "0316*"))
        ' On a second pass, a file named like a dBase register table whose content is not dBase is
        ' expected to be moved to the third store's Errors folder.
        File.WriteAllText(Path.Combine(third, "Z1_REG1.DBF"), "not a dBase table")
        Assert.Equal(0, Run("TaskPAN5500", "PAN5500", "PAN", Folder, QueueNo.ToString(), "False", "False", "True", "2", "False", "True"))
        Assert.Single(Directory.GetFiles(Path.Combine(third, "Errors"), "Z1_REG1*"))
    End Sub

    Private Shared Function ReportLine(ByVal key As String, ByVal count As String, ByVal amount As String) As String
        ' Builds a fixed-width report line: the key padded to 15 characters, the count
        ' right-aligned in 9 and the amount in 11. ReportLine("NET SALE", "20", "300.00") is 35
        ' characters, ending in "300.00".
        Return key.PadRight(15) & count.PadLeft(9) & amount.PadLeft(11)
    End Function

    <Fact>
    Public Sub PanasonicSendsTheReportTotalsOfAKnownStore()
        ' The {0} placeholder takes the store number. Only "N" & Entity matches the StoreNumber
        ' seeded in the constructor.
        Dim header = "X REPORT" & vbLf & "Store Number: {0}" & vbLf & "Date: 2012-02-13    Time: 10:02:32" & vbLf & New String("-"c, 40) & vbLf
        ' From this body the expected rows are: GROSS TL as H (20, 310), NET SALE as I (20, 300),
        ' and each CASH TD and VISA line, including those after the blank line, as a Payment. TXBL
        ' IN and M/M DISC give no row.
        Dim body = String.Join(vbLf, ReportLine("NET SALE", "20", "300.00"), ReportLine("CASH TD", "4", "120.50"), ReportLine("TXBL IN", "", "10.00"),
                               ReportLine("M/M DISC", "1", "2.00"), ReportLine("GROSS TL", "20", "310.00"), "", ReportLine("VISA", "1", "9.00"), ReportLine("CASH TD", "1", "5.00"))
        File.WriteAllText(Path.Combine(Folder, "known.txt"), String.Format(header, "N" & Entity) & body)
        File.WriteAllText(Path.Combine(Folder, "unknown.txt"), String.Format(header, "nobody") & body)
        ' Month 13 makes the date unreadable, so this file is expected in Error even though its
        ' store is known.
        File.WriteAllText(Path.Combine(Folder, "baddate.txt"), String.Format(header.Replace("2012-02-13", "2012-13-45"), "N" & Entity) & body)
        UseSettings("AutoStartPanasonic", "True")

        Assert.Equal(0, Run("TaskPanasonic", "Panasonic", Folder, "*.txt", QueueNo.ToString()))

        Dim sent = Drain(New MxMessageQueue(Of mxPolledData_Message)(MxQueueType.SqlQueue, QueueNo))
        Assert.Equal({"H|||20|310", "I|||20|300", "F|Payment|CASH TD|4|120.5", "F|Payment|VISA|1|9", "F|Payment|CASH TD|1|5"}, Rows(sent.Single()))
        ' The header's "2012-02-13" and "10:02:32" come back as PollDate "13-Feb-2012 10:02:32".
        Assert.Equal("13-Feb-2012 10:02:32", sent(0).Rows(0)("PollDate"))
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "Archive"), "known.txt.*", SearchOption.AllDirectories))
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "Error"), "unknown.txt.*", SearchOption.AllDirectories))
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "Error"), "baddate.txt.*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub TheSpeedOfServiceTimerSendsTheAveragesOfTheDeparturesToTheStoresSession()
        ' The tbSession row links the store to QueueNo, which is why the message is drained from
        ' the Session queue with that number.
        Scalar("INSERT INTO tbSession VALUES (@p0, 'LiveLink', @p1)", Entity, QueueNo)
        Dim line = Function(menu As String, service As String, eventName As String)
                       ' Builds a tab-separated line of 52 fields, all "1" except the date (0),
                       ' time (1), the menu value (10), the service value (21), the event name
                       ' (50) and the store number (51).
                       Dim fields = Enumerable.Repeat("1", 52).ToArray()
                       fields(0) = "03/15/2024" : fields(1) = "10:15:30 A" : fields(10) = menu : fields(21) = service
                       fields(50) = eventName : fields(51) = "N" & Entity
                       Return String.Join(vbTab, fields)
                   End Function
        ' The input mixes two Departure lines with a Car_Pull_In line, an Arrival line, a header
        ' line and a malformed line. The single message asserted below must carry average order
        ' time 50 and average service time 60.
        File.WriteAllLines(Path.Combine(Folder, "timer.txt"), {"Date" & vbTab & "Time", line("3", "50", "Departure"), line("40", "1", "Departure"),
                                                             line("60", "70", "Car_Pull_In"), line("99", "99", "Arrival"), "bad line"})
        UseSettings("AutoStartSpeedOfServiceTimer", "True", "SpeedOfServiceTimerFilePath", Folder, "SpeedOfServiceTimerFileMask", "*.txt")

        Assert.Equal(0, Run("TaskSpeedOfServiceTimer", "SpeedOfServiceTimer"))

        Dim sent = Drain(New MxMessageQueue(Of mxPolledData_Message)(MxQueueType.Session, QueueNo)).Single()
        Assert.Equal({"H|||0|0", "S|AverageOrderTime||0|50", "S|AverageServiceTime||0|60"}, Rows(sent))
        ' The date field "03/15/2024" and time "10:15:30 A" are expected to combine into PollDate
        ' 10:15:30 AM on 15 March 2024.
        Assert.Equal(#3/15/2024 10:15:30 AM#, CDate(sent.Rows(0)("PollDate")))
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "Archive"), "timer.txt", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub PollingTurnsNewPolledDataIntoSalesDroppingDuplicatesAndAddsRewards()
        ' A register type unique to this test, so the tbSales and tbPolledData queries below see
        ' only its rows.
        Dim pos = CInt(Scalar("INSERT INTO tbPollPOS (RegisterType) VALUES (@p0) RETURNING PollPOSID", "T" & Entity))
        Scalar("INSERT INTO tbPollPLU VALUES (@p0, 'COKE', 77)", pos)
        ' MessageID "old" is already processed. "again" repeats its transaction 1 COKE 1 5 and is
        ' expected to be dropped as a duplicate. "new" holds transaction 2 with COKE 2 10 and PIE
        ' 1 3 for customer "C" & Entity.
        Dim insert = "INSERT INTO tbPolledData (EntityID, PollPOSID, MessageID, RowNo, RecordType, TransactionID, TransactionDate, PollItem, Quantity, Amount, CustomerID, Processed) " &
                     "VALUES (@p0, @p1, @p2, @p3, 'I', @p4, '2024-03-15 12:00', @p5, @p6, @p7, @p8, @p9)"
        Scalar(insert, Entity, pos, "old" & Entity, 0, 1, "COKE", 1, 5, "", True)
        Scalar(insert, Entity, pos, "again" & Entity, 0, 1, "COKE", 1, 5, "", False)
        Scalar(insert, Entity, pos, "new" & Entity, 0, 2, "COKE", 2, 10, "C" & Entity, False)
        Scalar(insert, Entity, pos, "new" & Entity, 1, 2, "PIE", 1, 3, "C" & Entity, False)
        ' The 'old' token is three hours old and is expected to be removed; the 'now' token is
        ' expected to stay.
        Scalar("INSERT INTO tbQueueToken VALUES (@p0, 'gone', 1, now() - interval '3 hours'), (@p1, 'here', 1, now())", "old" & Entity, "now" & Entity)
        UseSettings("AutoStartPolling", "True", "Archive", "True", "UpdateItem", "True", "Dupes", "1", "Rewards", "True", "Max", "50")
        ' The task element is built by hand instead of through Run because it needs Set children,
        ' and the task name is "Polling" & Entity rather than a GUID.
        Dim task = TaskElement("TaskPolling", "Polling", "Polling" & Entity, Folder, Folder, "False", "True", "True")
        For Each pair In {"Archive|Archive", "UpdateItem|UpdateItem", "ItemsPerSale|Rewards", "CheckForDupes|Dupes", "Rewards|Rewards", "MaxFiles|Max"}
            ' Each pair is "Field|Setting". For example, "ItemsPerSale|Rewards" points the
            ' ItemsPerSale field at the Rewards setting, which is "True".
            task.Add(New XElement("Set", New XAttribute("Field", pair.Split("|"c)(0)), New XAttribute("Setting", pair.Split("|"c)(1))))
        Next
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", "Polling" & Entity)
        ' The log count is read first because tbPolledLog keeps entries from other runs; the run
        ' must add exactly two.
        Dim logged = "SELECT count(*) FROM tbPolledLog WHERE Message LIKE '% Polling Processing'", before = CInt(Scalar(logged))

        Assert.Equal(0, RunServerManager(Folder, task))

        ' COKE takes ItemID 77 from tbPollPLU. PIE has no PLU row, so its ItemID shows as empty,
        ' giving "PIE  1 3" with two spaces.
        Assert.Equal("COKE 77 2 10,PIE  1 3", Scalar("SELECT string_agg(PLUCode || ' ' || coalesce(ItemID::text, '') || ' ' || Quantity::float || ' ' || Amount::float, ',' ORDER BY PLUCode) FROM tbSales WHERE PollPOSID = @p0", pos))
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbPolledData WHERE PollPOSID = @p0 AND (NOT Processed OR MessageID = @p1)", pos, "again" & Entity)))
        ' One new transaction holding 2 + 1 = 3 items.
        Assert.Equal("1 3", Scalar("SELECT Transactions || ' ' || Items::float FROM tbItemsPerSale WHERE EntityID = @p0", Entity))
        ' The rewards amount is the customer's two new sale amounts, 10 + 3 = 13.
        Assert.Equal(13, CInt(Scalar("SELECT Amount FROM tbRewardsCustomer WHERE CustomerID = @p0", "C" & Entity)))
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbNewRewardsData WHERE CustomerID = @p0", "C" & Entity)))
        Assert.Equal("now" & Entity, Scalar("SELECT string_agg(QueueName, ',') FROM tbQueueToken WHERE QueueName IN (@p0, @p1)", "old" & Entity, "now" & Entity))
        Assert.Equal(before + 2, CInt(Scalar(logged)))
    End Sub
End Class
