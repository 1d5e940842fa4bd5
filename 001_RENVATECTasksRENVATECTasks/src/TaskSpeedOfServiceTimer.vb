' Reads tab-separated speed-of-service files from a configured folder, reduces each file to
' average order and service times, and posts those averages as polled data rows to the store's
' session message queue. ProcessTask drives the flow: ParseFileData fills an SOSDetail from one
' file, and the store number it found is resolved to an entity, a queue number and a POS setup.
' SendMessage then builds a table through CreateDataTable and SetNewDataRowValue and sends it.
' SendMessage reads the MessageQueueNumber property, so ProcessTask must set it for the current
' file first. Each file is then passed to ArchiveFile with an Archive or Error target folder.
Imports Brinofen.BusinessObjects
Imports Brinofen.Services
Imports Brinofen.MessageQueuing
Imports Brinofen.Services.BaseSystem.Queues
Imports Brinofen.Configuration
Imports System.Collections.Generic
Imports Brinofen.Data
Imports RENVATEC.Utilities.RENVATECUtils

Public Class TaskSpeedOfServiceTimer
    Inherits Task

    ''' <summary>
    ''' Each member's value is its position counting from 0, which is the index of that column after
    ''' splitting a line on tabs; adding, removing or reordering members shifts every later column
    ''' that ParseFileData reads.
    ''' </summary>
    Private Enum FieldPosition
        DateCol_0
        TimeCol_1
        Arrival_2
        Alert_3
        Booth_4
        Cashier_5
        Delivry_6
        Greet_7
        Greet1_8
        Greet2_9
        Menu_10
        Menu1_11
        Menu2_12
        OrderPt_13
        Order1_14
        Order215
        Pickup_16
        Pre_Alt_17
        Pre_Lp_18
        Presntr_19
        PWarn_20
        Service_21
        WaitAr_22
        Window1_23
        Window2_24
        QArrival_25
        QAlert_26
        QBooth_27
        QCashier_28
        QDelivry_29
        QGreet_30
        QGreet1_31
        QGreet2_32
        QMenu_33
        QMenu1_34
        QMenu2_35
        QOrderPt_36
        QOrder1_37
        QOrder2_38
        QPickup_39
        QPre_Alt_40
        QPre_Lp_41
        QPresntr_42
        QPWarn_43
        QService_44
        QWaitAr_45
        QWindow1_45
        QWindow2_47
        Lane_48
        CarsInQ_49
        EventCol_50
        StoreID_51
    End Enum

    ''' <summary>
    ''' Fixed negative id written into both TransactionId and POSTransactionId of every row that
    ''' SendMessage builds.
    ''' </summary>
    Private Const _serviceTransactionID As Long = -1000000000000L
    Private Const _sessionServiceType As String = "LiveLink"
    ''' <summary>
    ''' A data line is kept only when its event column contains this text or AllowedEvent2; other
    ''' events are skipped without a log entry.
    ''' </summary>
    Private Const AllowedEvent As String = "Departure"
    Private Const AllowedEvent2 As String = "Car_Pull_In"
    ''' <summary>
    ''' A line must split into exactly this many tab-separated fields, one per FieldPosition member;
    ''' any other count is logged as a format error and ignored.
    ''' </summary>
    Private Const FieldCount As Integer = 52

''' <summary>
''' Folder and search pattern come from configuration when the task is constructed; the FilePath and
''' FileMask properties can override them before ProcessTask runs.
''' </summary>
Private _filePath As String = ServerManagerConfiguration.SpeedOfServiceTimerFilePath
Private _fileMask As String = ServerManagerConfiguration.SpeedOfServiceTimerFileMask

Public Property FilePath As String
Get
Return _filePath
End Get
Set(ByVal Value As String)
_filePath = Value
End Set
End Property

Public Property FileMask As String
Get
Return _fileMask
End Get
Set(ByVal Value As String)
_fileMask = Value
End Set
End Property

''' <summary>
''' Set by ProcessTask for each file and read by SendMessage to choose the session queue.
''' </summary>
Private _messageQueueNumber As Integer
Public Property MessageQueueNumber As Integer
Get
Return _messageQueueNumber
End Get
Set(ByVal Value As Integer)
_messageQueueNumber = Value
End Set
End Property

Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
MyBase.New(Name, LogPath, LockFilePath, LockTask)
End Sub

Protected Overrides Sub GetSettings()
LogEnabled = ServerManagerConfiguration.LogSpeedOfServiceTimer
AutoMode = ServerManagerConfiguration.AutoStartSpeedOfServiceTimer
End Sub

    Public Overrides Sub ProcessTask()
        'prepare: get all files from the file directory
        'for each file, read data line by line
        Dim files As String()
        Dim isProcessSuccess As Boolean
        Try
            'Start
            If SetTaskRunning() = False Then Exit Sub
            ' GetFiles yields full paths; when FilePath is absolute these are rooted, so the
            ' Path.Combine in the archive step returns them unchanged.
            files = System.IO.Directory.GetFiles(FilePath, FileMask)
            For Each file As String In files
                If (String.IsNullOrEmpty(file)) Then
                    Continue For
                End If
                Log(String.Format("TaskSpeedOfServiceTimer: Start to process file ({0})", file))
                ' Reset for each file so the archive step sends the file to Error unless the whole
                ' path below succeeds, including when ParseFileData returns False.
                isProcessSuccess = False
                Try
                    Dim sosDetailData As New SOSDetail
                    If (ParseFileData(file, sosDetailData)) Then
                        ' All three lookups run before any result is checked, so Convert.ToInt32
                        ' on the entity id and the POS lookup run even for an unknown store.
                        sosDetailData.EntityID = EntityService.GetEntityIDByStoreNumber(sosDetailData.StoreNumber)
                        MessageQueueNumber = SessionService.GetMessageQueueNumber(Convert.ToInt32(sosDetailData.EntityID), _sessionServiceType)

                        Dim posSetup = PollPOSService.GetPollPOSByEntityID(sosDetailData.EntityID, Nothing)
                        ' Continue For inside this Try still runs the Finally block, so a file
                        ' rejected here is archived to the Error folder before the next file
                        ' starts.
                        If (sosDetailData.EntityID <= 0) Then
                            Log(String.Format("TaskSpeedOfServiceTimer: Not able to get entity for store number ({0}) in file ({1})", sosDetailData.StoreNumber, file))
                            isProcessSuccess = False
                            Continue For
                        End If
                        If (MessageQueueNumber <= 0) Then
                            Log(String.Format("TaskSpeedOfServiceTimer: Not able to get message queue number for entityID ({0}), service type ({1}) of file ({2})", sosDetailData.EntityID, _sessionServiceType, file))
                            isProcessSuccess = False
                            Continue For
                        End If
                        If (posSetup Is Nothing) Then
                            Log(String.Format("TaskSpeedOfServiceTimer: Not able to get Pollpos setup for entityID ({0}) in file ({1})", sosDetailData.EntityID, file))
                            isProcessSuccess = False
                            Continue For
                        End If

                        SendMessage(sosDetailData, posSetup)
                        isProcessSuccess = True
                    End If
                Catch ex As Exception
                    ' Any exception from parsing, the lookups or sending lands here; the Finally
                    ' block still archives the file, to Error.
                    isProcessSuccess = False
                    Log(String.Format("TaskSpeedOfServiceTimer: error happened while processing file ({0}), msg: {1}", file, ex.Message))
                Finally
                    'archive the file
                    ManageFiles.ArchiveFile(System.IO.Path.Combine(FilePath, file), ManageFiles.ArchiveFolderStyle.byModifyDate, ManageFiles.ArchiveFileNameStyle.keepSameName, System.IO.Path.Combine(FilePath, IIf(isProcessSuccess, "Archive", "Error").ToString()))
                End Try
            Next

        Catch ex As Exception
            ' Per-file errors are caught inside the loop, so this catches failures such as
            ' GetFiles on a missing folder or a throwing ArchiveFile, which ends the loop early.
            Log(String.Format("TaskSpeedOfServiceTimer: error happened, msg: {0}", ex.Message))
        Finally
            'Finish
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Holds one file's result: the store number and date of its last accepted line, plus averages
    ''' over all accepted lines.
    ''' </summary>
    Private Class SOSDetail
        Public EntityID As Long
        Public StoreNumber As String

        Public OrderAverageTime As Decimal = 0
        Public ServiceAverageTime As Decimal = 0
        Public TotalAverageTime As Decimal = 0

        Public transactionDate As Date = Nothing
    End Class

    ''' <summary>
    ''' Accumulates per-line timings into the SOSDetail it is given, changing it in place. It
    ''' returns False only when opening or reading the file throws. Bad lines are logged and
    ''' skipped, so a file with no usable line still returns True with zero averages and no store
    ''' number.
    ''' </summary>
    Private Function ParseFileData(ByVal fileName As String, ByVal sosDetailData As SOSDetail) As Boolean
        Dim streamReader As System.IO.StreamReader
        Dim res As Boolean = True
        Try
            'open the file for read
            Dim fStream As System.IO.FileStream = IO.File.OpenRead(fileName)
            streamReader = New IO.StreamReader(fStream)
            Dim tmpline As String
            Dim lineCount As Long = 0
            Dim orderCount As Decimal = 0
            Dim serviceCount As Decimal = 0
            Dim orderTime As Decimal = 0
            Dim serviceTime As Decimal = 0
            Dim totalTime As Decimal = 0
            Dim otherTime As Decimal = 0
            While Not streamReader.EndOfStream
                tmpline = streamReader.ReadLine().Trim
                lineCount = lineCount + 1
                If Not String.IsNullOrEmpty(tmpline) Then
                    Try
                        If (tmpline.StartsWith("Date")) Then
                            Continue While
                        End If
                        Dim tmpData() As String = tmpline.Split(vbTab)
                        If (tmpData.Length = FieldCount) Then
                            ' The And skips a line only when its event column contains neither
                            ' accepted text; this IndexOf is case-sensitive.
                            If (tmpData(FieldPosition.EventCol_50).IndexOf(AllowedEvent) < 0 And tmpData(FieldPosition.EventCol_50).IndexOf(AllowedEvent2) < 0) Then
                                Continue While
                            End If

                            ' Small readings count as none: a Service reading under 2, and Menu or
                            ' Window1 readings under 5, are set to "0", which removes them from
                            ' the counts and sums below. Non-numeric text makes CType throw, and
                            ' the Catch then logs the line.
                            If (CType(tmpData(FieldPosition.Service_21), Decimal) < 2) Then
                                tmpData(FieldPosition.Service_21) = "0"
                            End If
                            If (CType(tmpData(FieldPosition.Menu_10), Decimal) < 5) Then
                                tmpData(FieldPosition.Menu_10) = "0"
                            End If
                            If (CType(tmpData(FieldPosition.Window1_23), Decimal) < 5) Then
                                tmpData(FieldPosition.Window1_23) = "0"
                            End If
                            ' Only nonzero readings are counted, so each average covers the lines
                            ' that had a reading. For Menu values 3, 10 and 20, the 3 becomes 0,
                            ' orderCount is 2, orderTime is 30 and OrderAverageTime is 15.
                            If (CType(tmpData(FieldPosition.Menu_10), Decimal) > 0) Then
                                orderCount = orderCount + 1
                            End If
                            If (CType(tmpData(FieldPosition.Service_21), Decimal) > 0) Then
                                serviceCount = serviceCount + 1
                            End If
                            orderTime = orderTime + CType(tmpData(FieldPosition.Menu_10), Decimal)
                            serviceTime = serviceTime + CType(tmpData(FieldPosition.Service_21), Decimal)
                            totalTime = totalTime + CType(tmpData(FieldPosition.Window1_23), Decimal)
                            ' A non-numeric value here throws after this line has already been
                            ' added to the counts and the three sums above.
                            otherTime = otherTime + (CType(tmpData(FieldPosition.Menu1_11), Decimal) + CType(tmpData(FieldPosition.Menu2_12), Decimal) + CType(tmpData(FieldPosition.Window2_24), Decimal) + CType(tmpData(FieldPosition.QArrival_25), Decimal) + CType(tmpData(FieldPosition.QAlert_26), Decimal) + CType(tmpData(FieldPosition.QBooth_27), Decimal) + CType(tmpData(FieldPosition.QCashier_28), Decimal) + CType(tmpData(FieldPosition.QDelivry_29), Decimal) + CType(tmpData(FieldPosition.QGreet_30), Decimal) + CType(tmpData(FieldPosition.QGreet1_31), Decimal) + CType(tmpData(FieldPosition.QGreet2_32), Decimal) + CType(tmpData(FieldPosition.QMenu_33), Decimal) + CType(tmpData(FieldPosition.QMenu1_34), Decimal) + CType(tmpData(FieldPosition.QMenu2_35), Decimal) + CType(tmpData(FieldPosition.QOrderPt_36), Decimal) + CType(tmpData(FieldPosition.QOrder1_37), Decimal) + CType(tmpData(FieldPosition.QOrder2_38), Decimal) + CType(tmpData(FieldPosition.QPickup_39), Decimal) + CType(tmpData(FieldPosition.QPre_Alt_40), Decimal) + CType(tmpData(FieldPosition.QPre_Lp_41), Decimal) + CType(tmpData(FieldPosition.QPresntr_42), Decimal) + CType(tmpData(FieldPosition.QPWarn_43), Decimal) + CType(tmpData(FieldPosition.QService_44), Decimal) + CType(tmpData(FieldPosition.QWaitAr_45), Decimal) + CType(tmpData(FieldPosition.QWindow1_45), Decimal) + CType(tmpData(FieldPosition.QWindow2_47), Decimal))
                            ' Every accepted line overwrites this, so the file is assigned to the
                            ' store of its last accepted line.
                            sosDetailData.StoreNumber = tmpData(FieldPosition.StoreID_51)
                            ' A literal "M" is appended to the time text before parsing. A parse
                            ' failure is caught as a line error, but by then the line's times are
                            ' in the totals and StoreNumber is updated.
                            sosDetailData.transactionDate = Convert.ToDateTime(String.Format("{0} {1}M", tmpData(FieldPosition.DateCol_0), tmpData(FieldPosition.TimeCol_1)))
                        Else
                            Log(String.Format("TaskSpeedOfServiceTimer: Data format is not correct at line ({0}) in file ({1})", lineCount, fileName))
                        End If
                    Catch exLine As Exception
                        Log(String.Format("TaskSpeedOfServiceTimer: Data is error at line ({0}) in file ({1}), msg: {2}", lineCount, fileName, exLine.Message))
                    End Try
                Else
                    Log(String.Format("TaskSpeedOfServiceTimer: Data is empty at line ({0}) in file ({1})", lineCount, fileName))
                End If
            End While
            ' The averages stay 0 when no line had a reading, which avoids dividing by zero.
            If (orderCount > 0) Then
                sosDetailData.OrderAverageTime = Math.Round(orderTime / orderCount, 2)
            End If
            If (serviceCount > 0) Then
                sosDetailData.ServiceAverageTime = Math.Round(serviceTime / serviceCount, 2)
                ' Sums order, service, Window1 and the other columns and divides by the service
                ' count: with sums of 30, 100, 50 and 20 and serviceCount 2, the result is 200 / 2
                ' = 100.
                sosDetailData.TotalAverageTime = Math.Round((orderTime + serviceTime + totalTime + otherTime) / serviceCount, 2)
            End If
        Catch ex As Exception
            res = False
        Finally
            If Not streamReader Is Nothing Then
                streamReader.Close()
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Builds one "H" header row with amount 0 and two "S" rows carrying the order and service
    ''' averages. It wraps them in a polled data message tagged with the POS setup's register type
    ''' and poll id, and sends it to the session queue numbered MessageQueueNumber.
    ''' </summary>
    Private Sub SendMessage(ByVal sosData As SOSDetail, ByVal posSetup As PollPos)
        Dim dataSet As New data.DataSet
        Dim dTable As data.DataTable
        dTable = CreateDataTable()
        SetNewDataRowValue(dTable, "H", String.Empty, sosData, 0)
        SetNewDataRowValue(dTable, "S", "AverageOrderTime", sosData, sosData.OrderAverageTime)
        SetNewDataRowValue(dTable, "S", "AverageServiceTime", sosData, sosData.ServiceAverageTime)
        dataSet.Tables.Add(dTable)
        Dim messageQueue As New Brinofen.MessageQueuing.Queues.MxMessageQueue(Of Brinofen.Services.BaseSystem.Queues.mxPolledData_Message)(Brinofen.MessageQueuing.Queues.MxQueueType.Session, MessageQueueNumber)
        messageQueue.Send(New Brinofen.Services.BaseSystem.Queues.mxPolledData_Message(dataSet, posSetup.RegisterType, Convert.ToInt32(posSetup.PollPOSID), messageQueue.Database), "AutoGenerated")
    End Sub

    ''' <summary>
    ''' Entity and date come from sosData; the ids and counters these records do not use are set to
    ''' 0 or empty. ClerkName, CustomerID and SequenceNo stay DBNull, which their columns allow.
    ''' </summary>
    Private Sub SetNewDataRowValue(ByVal table As data.DataTable, ByVal recordType As String, ByVal recordSubType As String, ByVal sosData As SOSDetail, ByVal pollAmount As Decimal)
        Dim dRow = table.NewRow()
        dRow("RecordType") = recordType
        ' The case differs from the RecordSubType column, but DataTable name lookup falls back to
        ' a case-insensitive match, so this sets that column.
        dRow("RecordsubType") = recordSubType
        ' The Int32 column converts the Long entity id, so a value beyond Int32 range throws here.
        dRow("EntityId") = sosData.EntityID
        dRow("TransactionId") = _serviceTransactionID
        dRow("POSTransactionId") = _serviceTransactionID
        ' PollDate is a String column, so the date is stored as its string conversion; the Decimal
        ' amount below is likewise converted to Double.
        dRow("PollDate") = sosData.transactionDate
        dRow("PollAmount") = pollAmount
        dRow("PollCount") = 0
        dRow("ClerkId") = 0
        dRow("RegisterId") = 0
        dRow("PLUCodeId") = 0
        dRow("PLUCode") = String.Empty
        dRow("Flag") = 0
        table.Rows.Add(dRow)
    End Sub

    ''' <summary>
    ''' Defines the schema that SetNewDataRowValue fills. Columns with AllowDBNull False must be set
    ''' on every row or Rows.Add throws; the column types decide the conversions applied to the
    ''' written values. A new DataColumn is made each time because one column object can belong to
    ''' only one table.
    ''' </summary>
    Private Function CreateDataTable() As data.DataTable
        Dim myTable As New data.DataTable
        Dim dColumn As New data.DataColumn

        dColumn.DataType = System.Type.GetType("System.String")
        dColumn.ColumnName = "RecordType"
        dColumn.AllowDBNull = False
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.String")
        dColumn.ColumnName = "RecordSubType"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Int32")
        dColumn.ColumnName = "EntityId"
        dColumn.AllowDBNull = False
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.String")
        dColumn.ColumnName = "PollDate"
        dColumn.AllowDBNull = False
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Double")
        dColumn.ColumnName = "PollAmount"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Double")
        dColumn.ColumnName = "PollCount"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Int64")
        dColumn.ColumnName = "TransactionId"
        dColumn.AllowDBNull = False
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Int64")
        dColumn.ColumnName = "POSTransactionId"
        dColumn.AllowDBNull = False
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Int32")
        dColumn.ColumnName = "ClerkId"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.String")
        dColumn.ColumnName = "ClerkName"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.String")
        dColumn.ColumnName = "CustomerID"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Int32")
        dColumn.ColumnName = "RegisterId"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Int64")
        dColumn.ColumnName = "PLUCodeId"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.String")
        dColumn.ColumnName = "PLUCode"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Int32")
        dColumn.ColumnName = "SequenceNo"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        dColumn = New data.DataColumn
        dColumn.DataType = System.Type.GetType("System.Int32")
        dColumn.ColumnName = "Flag"
        dColumn.AllowDBNull = True
        myTable.Columns.Add(dColumn)

        Return myTable
    End Function
End Class
