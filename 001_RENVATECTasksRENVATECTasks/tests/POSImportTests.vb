Imports System.Messaging
Imports Brinofen.MessageQueuing.Queues
Imports Brinofen.Services.BaseSystem.Queues

''' <summary>
''' TaskARTSImport, TaskPOSixmlImport, TaskComprisTLog, TaskQuest, TaskServicePointTLD,
''' TaskSTM: a sample file becomes polled-data messages or rows and is
''' archived; a bad one is moved aside (or, for Quest, left). Needs rabbitmq-server on this machine.
''' </summary>
Public Class POSImportTests
    ''' <summary>
    ''' The trailing separator lets tests build paths by plain concatenation, as in Folder &amp;
    ''' "good.xml".
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder() & Path.DirectorySeparatorChar
    ''' <summary>
    ''' Random store id inserted explicitly, with Entity + 1 also used as a second store; the same
    ''' number is the register id and part of the store and POS codes.
    ''' </summary>
    Private ReadOnly Entity As Integer = New Random().Next(100000, 900000)
    ''' <summary>
    ''' Random queue number, so each test drains only its own messages.
    ''' </summary>
    Private ReadOnly QueueNo As Integer = New Random().Next(1000, 999999)
    ''' <summary>
    ''' Lines separated by LF: a header, COKE 2 for 5.00, FRIES 1 for 3.50, and a cash payment of
    ''' 8.50 = 5.00 + 3.50.
    ''' </summary>
    Private Const Csv = "H,1001,2024-03-15 12:30:00,4,7,Ann" & vbLf & "I,COKE,2,5.00" & vbLf & "I,FRIES,1,3.50" & vbLf & "F,Payment,CASH,1,8.50"

    ''' <summary>A store N&lt;entity&gt; polling the POS of that register type.</summary>
    Private Sub Store(ByVal registerType As String)
        ' ON CONFLICT lets the register type already exist from another test.
        Scalar("INSERT INTO tbPollPOS (RegisterType) VALUES (@p0) ON CONFLICT DO NOTHING", registerType)
        Scalar("INSERT INTO tbEntity (EntityID, StoreNumber) VALUES (@p0, @p1)", Entity, "N" & Entity)
        ' POS store code "C" & Entity, which is also the name of the Compris store folder.
        Scalar("INSERT INTO tbPollConfiguration (EntityID, PollPOSID, POSStoreCode) SELECT @p0, PollPOSID, @p1 FROM tbPollPOS WHERE RegisterType = @p2", Entity, "C" & Entity, registerType)
        Scalar("INSERT INTO tbPollPOSRegister (EntityID, PollPOSID, RegisterID) SELECT @p0, PollPOSID, @p1 FROM tbPollPOS WHERE RegisterType = @p2", Entity, Entity, registerType)
    End Sub

    Private Function Run(ByVal taskClass As String, ByVal key As String, ByVal name As String, ByVal args() As String, Optional ByVal onceSeconds As Integer = 0) As Integer
        ' Due immediately, so the single pass runs it.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)
        UseSettings("AutoStart" & key, "True", "ServicePointTLDPath", Folder)
        Dim task = TaskElement(taskClass, key, args)
        ' OnceSeconds is added only when a positive value is given.
        If onceSeconds > 0 Then task.SetAttributeValue("OnceSeconds", onceSeconds)
        Return RunServerManager(Folder, task)
    End Function

    Private Function NewName(ByVal key As String) As String
        ' A new GUID for every call, so two tasks in one test, as in the STM test, get different
        ' names.
        Return key & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>The rows of the messages on a queue, taken off it: RecordType|RecordSubType|PLUCode|PollCount|PollAmount.</summary>
    Private Shared Function Drain(ByVal type As MxQueueType, ByVal queueNo As Integer) As List(Of String())
        ' Reads messages until ReceiveNextAndLeave returns False, turning each sales message into
        ' its rows in table order.
        Dim queue As New MxMessageQueue(Of mxPolledData_Message)(type, queueNo), sent As New List(Of String()), msg As mxPolledData_Message = Nothing, raw As Message = Nothing
        While queue.ReceiveNextAndLeave(msg, 1, raw)
            If msg Is Nothing Then Continue While ' not a sales message: it stays
            ' CDbl normalises numbers, so "1.50" becomes "1.5" and "5.00" becomes "5".
            sent.Add(msg.GetTransaction().Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("RecordType"), r("RecordSubType"), r("PLUCode"), CDbl(r("PollCount")), CDbl(r("PollAmount")))).ToArray())
            ' Each handled sales message is purged so it isn't read again.
            queue.PurgeMessage(raw)
        End While
        Return sent
    End Function

    Private Function Moved(ByVal folder As String, ByVal name As String) As Boolean
        ' Checks the folder exists before GetFiles, which would throw on a missing folder, and
        ' then requires exactly one match for the name prefix anywhere below it.
        Return Directory.Exists(Path.Combine(Me.Folder, folder)) AndAlso Directory.GetFiles(Path.Combine(Me.Folder, folder), name & "*", SearchOption.AllDirectories).Length = 1
    End Function

    <Fact>
    Public Sub ARTSSendsEachPOSLogTransactionsSalesAndSpeedOfServiceAndMovesABadFileToError()
        Store("ARTS")
        ' One transaction: COKE sold 2 for 5.00, FRIES returned for 3.50, tax 0.15, cash 1.50,
        ' grand total 1.50, from 12:30:00 to 12:31:30.
        File.WriteAllText(Folder & "good.xml", "<POSLog xmlns=""http://www.nrf-arts.org/IXRetail/namespace/""><Transaction><RetailStoreID>N" & Entity & "</RetailStoreID>" &
            "<WorkstationID>2</WorkstationID><SequenceNumber>1001</SequenceNumber><BeginDateTime>2024-03-15T12:30:00</BeginDateTime><EndDateTime>2024-03-15T12:31:30</EndDateTime>" &
            "<OperatorID OperatorName=""Ann"">7</OperatorID><RetailTransaction><LineItem><Sale><ItemID>COKE</ItemID><ExtendedAmount>5.00</ExtendedAmount><Quantity>2</Quantity></Sale></LineItem>" &
            "<LineItem><Return><ItemID>FRIES</ItemID><ExtendedAmount>3.50</ExtendedAmount></Return></LineItem><LineItem><Tax><Amount>0.15</Amount></Tax></LineItem>" &
            "<LineItem><Tender TenderType=""Cash""><Amount>1.50</Amount></Tender></LineItem><Total TotalType=""TransactionGrandAmount"">1.50</Total></RetailTransaction></Transaction></POSLog>")
        ' Truncated XML that can't be parsed.
        File.WriteAllText(Folder & "bad.xml", "<POSLog><Transaction>")
        Scalar("INSERT INTO tbEntity (EntityID, StoreNumber) VALUES (@p0, @p1)", Entity + 1, "N" & Entity + 1)
        ' Same file for store Entity + 1, which exists but has no poll configuration; the trailing
        ' "<" limits the replace to the store id element.
        File.WriteAllText(Folder & "nopos.xml", File.ReadAllText(Folder & "good.xml").Replace("N" & Entity & "<", "N" & Entity + 1 & "<"))
        Dim name = NewName("ARTS")

        ' Runs once for 2 seconds and must exit with 0.
        Assert.Equal(0, Run("TaskARTSImport", "ARTSImport", name, {name, Folder, Folder, "False", "ARTS", Folder, "True", "True", "2", "*.xml", "30", "30", "10", "0", "0", "0", "False", QueueNo.ToString(), "True", "True"}, 2))

        Dim sent = Drain(MxQueueType.Default, QueueNo)
        ' The return becomes count -1 and amount -3.5, and the header carries the 1.5 grand total.
        Assert.Equal({"H|||1|1.5", "I||COKE|2|5", "I||FRIES|-1|-3.5", "F|Tax||1|0.15", "F|Payment|Cash|1|1.5"}, sent(0))
        ' The second message is speed of service: 12:30:00 to 12:31:30 is 90 seconds.
        Assert.Equal({"S|SpeedOfService||1|90"}, sent(1))
        Assert.True(Moved("Archive", "good") AndAlso Moved("Error", "bad") AndAlso Moved("Error", "nopos"))
        ' The run records its data directory for the task.
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbTaskARTS a JOIN tbTask t USING (TaskNameId) WHERE t.TaskName = @p0 AND a.DataDirectory = @p1", name, Folder)))
    End Sub

    <Fact>
    Public Sub POSixmlSendsAStoresTransactionsWithItsPayTypesAndMovesAnUnknownStoresFileToError()
        Store("POSIXML")
        ' Pay types 9 and 8 are also passed as task arguments, and come out as GiftCertificate and
        ' DeliveryCharge; type 1 stays Payment.
        Dim tx = "<Transaction Number=""5"" Register=""2"" Date=""2024-03-15T12:30:00"" Clerk=""7""><Item PLU=""COKE"" Quantity=""2"" Amount=""5.00""/>" &
                 "<Payment PayType=""1"" Name=""CASH"" Amount=""3.00""/><Payment PayType=""9"" Name=""GIFT"" Amount=""1.00""/><Payment PayType=""8"" Name=""DELIVERY"" Amount=""1.00""/></Transaction>"
        File.WriteAllText(Folder & "good.xml", "<POSixml StoreNumber=""N" & Entity & """>" & tx & "</POSixml>")
        ' Store number "nobody" has no configuration, so this file goes to Error.
        File.WriteAllText(Folder & "nobody.xml", "<POSixml StoreNumber=""nobody"">" & tx & "</POSixml>")
        Dim name = NewName("POSixml")

        Assert.Equal(0, Run("TaskPOSixmlImport", "POSixmlImport", name, {name, Folder, Folder, "False", "POSixml", Folder, "True", "True", "2", "*.xml", "30", "30", "10", "0", "0", "False", "9", "8", QueueNo.ToString(), "True", "True"}, 2))

        ' The header amount 5 is the item total.
        Assert.Equal({"H|||1|5", "I||COKE|2|5", "F|Payment|CASH|1|3", "F|GiftCertificate|GIFT|1|1", "F|DeliveryCharge|DELIVERY|1|1"}, Drain(MxQueueType.Transactional, QueueNo).Single())
        Assert.True(Moved("Archive", "good") AndAlso Moved("Error", "nobody"))
    End Sub

    <Fact>
    Public Sub ComprisTLogSendsEachStoreFolderFileAndMovesABadOneToErrors()
        Store("COMPRIS")
        ' Files are read from the folder named by the POS store code.
        Dim dir = Directory.CreateDirectory(Folder & "C" & Entity).FullName
        File.WriteAllText(Path.Combine(dir, "a.txt"), Csv)
        ' A line that isn't valid for this format.
        File.WriteAllText(Path.Combine(dir, "b.txt"), "X,what")
        Dim name = NewName("Compris")
        ' Configures the task directly with the folder and queue number.
        Scalar("INSERT INTO tbTaskComprisTLog SELECT ""TaskNameId"", @p1, 10, @p2, true, true FROM qryRENVATECTask_GetTask(@p0)", name, Folder, QueueNo)

        Assert.Equal(0, Run("TaskComprisTLog", "ComprisTLog", name, {name}))

        Assert.Equal({"H|||1|8.5", "I||COKE|2|5", "I||FRIES|1|3.5", "F|Payment|CASH|1|8.5"}, Drain(MxQueueType.Transactional, QueueNo).Single())
        ' Archived and error files keep their name as a prefix followed by "_".
        Assert.True(Moved("C" & Entity & "/Archive", "a_") AndAlso Moved("C" & Entity & "/Errors", "b_"))
    End Sub

    <Fact>
    Public Sub QuestSendsSalesAndAttendanceByRegisterAndLeavesAFileItCannotRead()
        Store("QUEST")
        ' The header's register becomes Entity, the register added by Store, and a T line adds an
        ' attendance record for clerk 7.
        File.WriteAllText(Folder & "1.bjl", Csv.Replace(",4,7,", "," & Entity & ",7,") & vbLf & "T,S," & Entity & ",7,Ann,2024-03-15 09:00:00")
        ' Register 999999 isn't configured; the test expects this file to stay where it is.
        File.WriteAllText(Folder & "2.bjl", "H,1,2024-03-15 12:00:00,999999,1,Bob")
        Dim name = NewName("Quest"), pos = CStr(Scalar("SELECT PollPOSID FROM tbPollPOS WHERE RegisterType = 'QUEST'"))

        Assert.Equal(0, Run("TaskQuest", "Quest", name, {name, Folder, Folder, "False", "Quest", Folder, "1", "-1", "Quest", "True", "True", "2", pos, "*.bjl", QueueNo.ToString(), "True", "True"}))

        Dim queue As New MxMessageQueue(Of mxPolledData_TA_Message)(MxQueueType.Transactional, QueueNo), ta As mxPolledData_TA_Message = Nothing, raw As Message = Nothing
        ' Drain skips the attendance message, which is not a sales message, so it stays on the
        ' queue.
        Assert.Equal(4, Drain(MxQueueType.Transactional, QueueNo).Single().Length)
        Assert.True(queue.ReceiveNextAndLeave(ta, 1, raw))
        ' The attendance message carries the store, type S and clerk 7.
        Assert.Equal({CStr(Entity), "S", "7"}, {CStr(ta.EntityId), ta.AttendanceType, CStr(ta.ClerkId)})
        queue.PurgeMessage(raw)
        Assert.True(Moved("Archive", "1_") AndAlso File.Exists(Folder & "2.bjl"))
    End Sub

    <Fact>
    Public Sub ServicePointWritesEachStoresFileToPolledDataAndMovesABadOneToErrors()
        Store("SERVICEPOINT")
        Dim dir = Directory.CreateDirectory(Folder & "N" & Entity).FullName
        File.WriteAllText(Path.Combine(dir, "a.xml"), "<ServicePoint><Transaction Number=""7"" Date=""2024-03-15T12:30:00""><Item PLU=""TEA"" Quantity=""3"" Amount=""6.00""/></Transaction></ServicePoint>")
        ' Wrong root element, so this file must go to Errors.
        File.WriteAllText(Path.Combine(dir, "b.xml"), "<Other/>")
        Dim name = NewName("ServicePoint")

        Assert.Equal(0, Run("TaskServicePointTLD", "ServicePointTLD", name, {name, Folder, Folder, "False", "Service Point", "True", "2", "1", "1", "True", "True"}))

        ' Rows in RowNo order: header quantity 1 and amount 6, then TEA 3 for 6.
        Assert.Equal("H 1 6,I 3 6", Scalar("SELECT string_agg(RecordType || ' ' || Quantity::float || ' ' || Amount::float, ',' ORDER BY RowNo) FROM tbPolledData WHERE EntityID = @p0", Entity))
        Assert.True(Moved("N" & Entity & "/Archive", "a_") AndAlso Moved("N" & Entity & "/Errors", "b_"))
    End Sub

    <Fact>
    Public Sub STMSendsItsStoresFilesOnlyForItsInstance()
        Store("STM")
        Dim dir = Directory.CreateDirectory(Folder & "N" & Entity).FullName
        File.WriteAllText(Path.Combine(dir, "a.txt"), Csv)
        Dim name = NewName("STM"), other = NewName("STM")

        ' The first task is given Entity Mod 2 + 1, which never equals Entity Mod 2, and it must
        ' leave the store's file untouched.
        Assert.Equal(0, Run("TaskSTM", "STM", other, {other, Folder, Folder, "False", "STM", Folder, "True", "True", "2", "2", CStr(Entity Mod 2 + 1), QueueNo.ToString(), "True", "True"}, 2))
        Assert.True(File.Exists(Path.Combine(dir, "a.txt")))
        ' The second task is given Entity Mod 2 and must send and archive the file.
        Assert.Equal(0, Run("TaskSTM", "STM", name, {name, Folder, Folder, "False", "STM", Folder, "True", "True", "2", "2", CStr(Entity Mod 2), QueueNo.ToString(), "True", "True"}, 2))

        Assert.Equal(4, Drain(MxQueueType.Transactional, QueueNo).Single().Length)
        Assert.True(Moved("N" & Entity & "/Archive", "a_"))
    End Sub
End Class
