' Description  : This task reads flat files on Panasonic servers

Imports RENVATEC.Utilities
Imports Brinofen.BusinessObjects
Imports Mx.MessageQueuing
Imports Brinofen.MessageQueuing.Queues
Imports Mx.Polling
Imports Mx.Polling.BusinessObjects
Imports Brinofen.Services
Imports Mx.Services.BaseSystem
Imports Brinofen.Services.BaseSystem.Queues
Imports RENVATEC.Generic
Imports System.Data
Imports System.IO
Imports Mx.BusinessObjects.PointOfSale
Imports System.Text.RegularExpressions
Imports RENVATEC.Utilities.RENVATECUtils
Imports System

''' <summary>
''' Polls store folders under a root path and turns their point-of-sale data into sales messages on
''' a transactional queue, in one of two modes chosen by CustomProcess. In the default mode, a
''' folder named S followed by a number yields an entity id. The rows of its REG1 and PLU .dbf
''' tables, read through an ODBC connection string, become QueueRecord lists that SendMessage
''' queues. In custom mode, the folder name is looked up as a store code and the register positions
''' are loaded; each *ABCR.TXT file then becomes one message and each *ejv_POS.csv file one message
''' per transaction. The entity id, register positions and cached queue are instance state: they are
''' set by each folder's lookup and read by the send methods, so that lookup must run before the
''' folder's files. Every file handled is passed to the archive helper with an Archive or Errors
''' subfolder chosen by its outcome, and the task's settings are kept in a database row through
''' WriteToDatabase, UpdateDatabase and DeleteFromDatabase.
''' </summary>
Public Class TaskPAN5500
    Inherits Task

#Region "Members"
    ''' <summary>
    ''' Created on the first SendMessage call that has records and reused for the rest of the
    ''' instance's life, so a later change to MessageQueueNumber does not reach an existing queue.
    ''' </summary>
    Private _salesQueue As MxMessageQueue(Of mxPolledData_Message)

    Private _messageQueueNumber As Integer
    Private _entityID As Integer
    Private _filePath As String
    Private _fileName As String
    Private _transactionDate As Date
    ''' <summary>
    ''' Written from the register file date in ProcessCustomRegisterData and also passed by the
    ''' REG1/PLU sends in ProcessTask.
    ''' </summary>
    Private _transactionID As Long
    Private _customProcess As Boolean
    ''' <summary>
    ''' Filled once in the constructor from _posType and carried by every queued message.
    ''' </summary>
    Private _posId As Integer = 0

    Private Const _posType As String = "PAN5500"
    ''' <summary>
    ''' The [FilePathName] placeholder is replaced by a store folder, so each .dbf file in that
    ''' folder acts as a table named by its file name in the SQL.
    ''' </summary>
    Private Const _connectionString As String = "Driver={Microsoft dBase Driver (*.dbf)};DBQ=[FilePathName]"
    Private Const _replacementString As String = "[FilePathName]"
    ''' <summary>
    ''' Matches folder names that begin with S; ParseEntityID then keeps only those whose remainder
    ''' is numeric.
    ''' </summary>
    Private Const _directorySearchPattern As String = "S*"
    Private Const _filenameREG1 As String = "Z1_REG1.DBF"
    Private Const _filenamePLU As String = "Z1_PLU.DBF"

    ''' <summary>
    ''' Rebuilt for each folder in the default mode. ProcessREG1 and ProcessPLU both append to the
    ''' eat-in list, and nothing in this class adds to the take-out list, so its send queues nothing
    ''' and reports success.
    ''' </summary>
    Private _recordsEatIn As List(Of QueueRecord)
    Private _recordsTakeOut As List(Of QueueRecord)

    Private _eatInTotal As Decimal
    Private _takeOutTotal As Decimal

    Private _eatInTransactionCount As Integer
    Private _takeOutTransactionCount As Integer

    ''' <summary>
    ''' Maps register id to position text for the current store and is rebuilt by GetRegisters;
    ''' SendJournalData drops transactions from registers whose position equals _excludeLocation.
    ''' </summary>
    Private _registerLocation As Dictionary(Of Integer, String)

    Private Const _excludeLocation As String = "Order Taker"
    ''' <summary>
    ''' Compared exactly with column 0 of each journal row; a row with any other value is ignored.
    ''' </summary>
    Private Const _recordTypeHeader As String = "T"
    Private Const _recordTypeItem As String = "TR"

    ''' <summary>
    ''' Register files are found by *ABCR.TXT, and the text before this suffix in the file name
    ''' holds the day and month of the data.
    ''' </summary>
    Private Const _registerFilenameSuffix As String = "ABCR.TXT"
    Private Const _journalFilenameSuffix As String = "ejv_POS.csv"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Changes made through these properties reach the stored task row only when UpdateDatabase is
    ''' called.
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Set(ByVal Value As String)
            _filePath = Value
        End Set
    End Property

    Public Property MessageQueueNumber() As Integer
        Get
            Return _messageQueueNumber
        End Get
        Set(ByVal Value As Integer)
            _messageQueueNumber = Value
        End Set
    End Property

    Public Property CustomProcess() As Boolean
        Get
            Return _customProcess
        End Get
        Set(ByVal Value As Boolean)
            _customProcess = Value
        End Set
    End Property

#End Region

#Region "Constructors/Destructors"

    ''' <summary>
    ''' The logging, run-mode and folder settings are copied before WriteToDatabase because it
    ''' stores them; pass AddToDatabase False to build the task without inserting a new database
    ''' row.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean, ByVal Description As String, ByVal FilePath As String, ByVal MessageQueueNumber As Integer, ByVal CustomProcess As Boolean, ByVal RunAsync As Boolean, ByVal AutoStart As Boolean, ByVal LogLevel As Integer, ByVal LogEnabled As Boolean, Optional ByVal AddToDatabase As Boolean = True)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)

        Me.LogEnabled = LogEnabled
        Me.LogDebugLevel = LogLevel

        Me.RunAsync = RunAsync
        Me.AutoMode = AutoStart
        Me.Description = Description

        _filePath = FilePath
        _messageQueueNumber = MessageQueueNumber
        _customProcess = CustomProcess

        ' Must be known before any send, since every mxPolledData_Message carries it.
        _posId = PollPOSService.GetPollPosIdByRegisterType(_posType)

        If AddToDatabase Then
            WriteToDatabase()
        End If

    End Sub

#End Region

#Region "Structures/Enums"

    Friend Class QueueRecord

        Public ReadOnly Property RecordType() As String
        Public ReadOnly Property RecordSubType() As String
        Public ReadOnly Property TransactionDate As Date
        Public ReadOnly Property RegisterId As Integer
        Public ReadOnly Property PollItem As String
        Public ReadOnly Property PollItemID As Integer
        Public ReadOnly Property Quantity As Decimal
        Public ReadOnly Property Amount As Decimal
        Public ReadOnly Property ServiceType As MxEnums.PosServiceType

        ''' <summary>
        ''' Short form for records tied to no register: RegisterId is 0 and the service type is
        ''' Default.
        ''' </summary>
        Public Sub New(ByVal recordType As String, ByVal recordSubType As String, ByVal transactionDate As Date, ByVal pollItem As String, pollItemID As Integer, ByVal quantity As Decimal, ByVal amount As Decimal)
            Me._recordType = recordType
            Me._recordSubType = recordSubType
            Me._transactionDate = transactionDate
            Me._pollItem = pollItem
            Me._pollItemID = pollItemID
            Me._quantity = quantity
            Me._amount = amount
            Me._registerId = 0
            Me._serviceType = MxEnums.PosServiceType.Default
        End Sub

        Public Sub New(ByVal recordType As String, ByVal recordSubType As String, ByVal transactionDate As Date, ByVal pollItem As String, pollItemID As Integer, ByVal quantity As Decimal, ByVal amount As Decimal, ByVal registerId As Integer, serviceType As MxEnums.PosServiceType)
            Me._recordType = recordType
            Me._recordSubType = recordSubType
            Me._transactionDate = transactionDate
            Me._pollItem = pollItem
            Me._pollItemID = pollItemID
            Me._quantity = quantity
            Me._amount = amount
            Me._registerId = registerId
            Me._serviceType = serviceType
        End Sub
    End Class

    ''' <summary>
    ''' Attribute placed on IndexREG1 members that holds the record type, subtype, poll item label
    ''' and whether the row is queued; it is read back by reflection through GetMapping.
    ''' </summary>
    Private Class EnumMapping
        Inherits System.Attribute

        Public Sub New(ByVal recordType As String, ByVal recordSubType As String, ByVal pollItem As String, ByVal enabled As Boolean)
            _recordType = recordType
            _recordSubType = recordSubType
            _pollItem = pollItem
            _enabled = enabled
        End Sub

        Private _recordType As String
        Private _recordSubType As String
        Private _pollItem As String
        Private _enabled As Boolean

        Public ReadOnly Property RecordType() As String
            Get
                Return _recordType
            End Get
        End Property

        Public ReadOnly Property RecordSubType() As String
            Get
                Return _recordSubType
            End Get
        End Property

        Public ReadOnly Property PollItem() As String
            Get
                Return _pollItem
            End Get
        End Property

        Public ReadOnly Property Enabled() As Boolean
            Get
                Return _enabled
            End Get
        End Property

        ''' <summary>
        ''' These getters return an empty string, or False, when the value has no EnumMapping
        ''' attribute.
        ''' </summary>
        Public Shared Function GetRecordType(Of T)(ByVal type As T) As String
            Dim mapping = GetMapping(type)

            If mapping Is Nothing Then
                Return String.Empty
            Else
                Return mapping.RecordType
            End If
        End Function

        Public Shared Function GetRecordSubType(Of T)(ByVal type As T) As String
            Dim mapping = GetMapping(type)

            If mapping Is Nothing Then
                Return String.Empty
            Else
                Return mapping.RecordSubType
            End If
        End Function

        Public Shared Function GetPollItem(Of T)(ByVal type As T) As String
            Dim mapping = GetMapping(type)

            If mapping Is Nothing Then
                Return String.Empty
            Else
                Return mapping.PollItem
            End If
        End Function

        Public Shared Function GetEnabled(Of T)(ByVal type As T) As Boolean
            Dim mapping = GetMapping(type)

            If mapping Is Nothing Then
                Return False
            Else
                Return mapping.Enabled
            End If
        End Function

        ''' <summary>
        ''' Finds the enum field named by the value's ToString and returns its first EnumMapping. A
        ''' value with no member, such as CType(4, IndexREG1), prints as "4", so GetField finds
        ''' nothing and Nothing is returned.
        ''' </summary>
        Public Shared Function GetMapping(Of T)(ByVal type As T) As EnumMapping
            Dim memberInfo = GetType(T).GetField(type.ToString())
            If memberInfo IsNot Nothing Then
                Dim attributes = memberInfo.GetCustomAttributes(GetType(EnumMapping), True)
                If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
                    Return DirectCast(attributes(0), EnumMapping)
                End If
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Length follows Amount, so it equals 3, the column count of a register row.
    ''' </summary>
    Private Enum RegisterIndex
        Description = 0
        Count = 1
        Amount = 2

        Length
    End Enum

    ''' <summary>
    ''' Column positions of a T row. ProcessJournalFile reads them by literal number: 1 is the
    ''' transaction id, 2 the date, 3 the service type, 4 the total and 5 the discount.
    ''' </summary>
    Private Enum JournalHeaderIndex
        RecordType = 0
        TransactionID
        TransactionDate
        ServiceType
        Total
        Discount
        PaymentType
        PaymentAmount
    End Enum

    ''' <summary>
    ''' Column positions of a TR row; ProcessJournalFile reads quantity from 2, description from 3
    ''' and price from 4.
    ''' </summary>
    Private Enum JournalItemIndex
        RecordType = 0
        TransactionID
        Quantity
        ItemDescription
        ItemPrice
        ErrorMessage
    End Enum

    ''' <summary>
    ''' Each value is the 1-based row position of a total in the REG1 table, and each name is a
    ''' custom register record type with every non-letter removed. Positions without a member, such
    ''' as 1, 4 or 16, have no mapping and their rows are dropped; members marked False are
    ''' recognised but never queued.
    ''' </summary>
    Private Enum IndexREG1
        <EnumMapping("I", "", "GROSS TL", False)> GROSSTL = 2                       ' 2
        <EnumMapping("F", "Waste", "F WASTE", True)> FWASTE = 3                     ' 3	
        <EnumMapping("F", "DiscountTotal", "M/M DISC", False)> MMDISC = 5           ' 5
        <EnumMapping("F", "Coupon", "COUPONS", True)> COUPONS = 6                   ' 6
        <EnumMapping("F", "DiscountTotal", "CHARITY", True)> CHARITY = 7            ' 7	
        <EnumMapping("F", "DiscountTotal", "EMP FOOD", True)> EMPFOOD = 8           ' 8	
        <EnumMapping("F", "DiscountTotal", "EMP CLTB", True)> EMPCLTB = 9           ' 9	
        <EnumMapping("F", "DiscountTotal", "MGR DISC", True)> MGRDISC = 10          ' 10
        <EnumMapping("F", "DiscountTotal", "10% DISC", True)> DISC = 11             ' 11	
        <EnumMapping("F", "DiscountTotal", "OPN DISC", True)> OPNDISC = 12          ' 12	
        <EnumMapping("F", "Discount", "DISC TTL", False)> DISCTTL = 13              ' 13
        <EnumMapping("F", "Discount", "DISC NUM", False)> DISCNUM = 14              ' 14
        <EnumMapping("F", "Rounding", "ROUNDING", True)> ROUNDING = 15              ' 15
        <EnumMapping("F", "NetSales", "NET SALE", False)> NETSALE = 17              ' 17
        <EnumMapping("F", "TaxableIn", "TXBL IN ", True)> TAXABLEIN = 18            ' 18
        <EnumMapping("F", "Tax", "GST IN", True)> GSTIN = 19                        ' 19
        <EnumMapping("F", "TaxableOut", "TXBL OUT", True)> TAXABLEOUT = 20          ' 20
        <EnumMapping("F", "Tax", "GST OUT", True)> GSTOUT = 21                      ' 21
        <EnumMapping("F", "Taxable", "TAXABLE", True)> TAXABLE = 22                 ' 22
        <EnumMapping("F", "Tax", "GST", False)> GST = 23                            ' 23
        <EnumMapping("F", "GiftCertificateSold", "GIFT CRT", True)> GIFTCRT = 26    ' 26	
        <EnumMapping("F", "GiftCertificateRedeemed", "GIFT RDM", True)> GIFTRDM = 27 ' 27	
        <EnumMapping("F", "PaidOut", "PAID OUT", True)> PAIDOUT = 28                ' 28
        <EnumMapping("F", "PaidIn", "PAID IN", True)> PAIDIN = 29                   ' 29
        <EnumMapping("F", "Payment", "MASTER C", True)> MASTERC = 31                ' 31
        <EnumMapping("F", "Payment", "VISA", True)> VISA = 32                       ' 32
        <EnumMapping("F", "Payment", "EFTPOS", True)> EFTPOS = 33                   ' 33
        <EnumMapping("F", "Payment", "BANK CD", True)> BANKCD = 34                  ' 34
        <EnumMapping("F", "Payment", "CORPSALE", True)> CORPSALE = 35               ' 35
        <EnumMapping("F", "Payment", "CRED NUM", False)> CREDNUM = 36               ' 36
        <EnumMapping("F", "Payment", "CRED TL", False)> CREDTL = 37                 ' 37
        <EnumMapping("F", "Payment", "CASH TD", True)> CASHTD = 38                  ' 38
        <EnumMapping("F", "Payment", "CHEK DWR", True)> CHEKDWR = 39                ' 39
        <EnumMapping("F", "Payment", "CASH DWR", False)> CASHDWR = 40               ' 40
        <EnumMapping("F", "Payment", "DRAWER", False)> DRAWER = 42                  ' 42
        <EnumMapping("F", "TotalNetEatIn", "EAT-IN", True)> EATIN = 44              ' 44
        <EnumMapping("F", "TotalNetTakeOut", "TAKE-OUT", True)> TAKEOUT = 46        ' 46
        <EnumMapping("F", "TotalNetDriveThru", "DR-THRU", True)> DRTHRU = 48        ' 48
        <EnumMapping("I", "", "T/O AMT", False)> TOAMT = 50                         ' 50
        <EnumMapping("I", "", "T/O CNT", False)> TOCNT = 51                         ' 51
        <EnumMapping("F", "Void", "VOID ITM", True)> VOIDITM = 53                   ' 53
        <EnumMapping("F", "CancelledOrder", "CNCL ORD", True)> CNCLORD = 54         ' 54
        <EnumMapping("F", "ErrorCorrection", "ERR CORR", True)> ERRCORR = 55        ' 55
        <EnumMapping("F", "ManualVoid", "MAN VOID", True)> MANVOID = 56             ' 56
        <EnumMapping("F", "PriceChange", "PRICE CG", True)> PRICECG = 58            ' 58
        <EnumMapping("F", "RebootTill", "REBOOTTL", True)> REBOOTTL = 59            ' 59
        <EnumMapping("I", "", "M/M TTL", False)> MMTTL = 110                        ' 110
    End Enum

#End Region

#Region "Methods"

    ' Main entry point
    Public Overrides Sub ProcessTask()
        ' Each folder is handled inside its own Try, so one bad folder only sends its files to
        ' Errors and the loop moves on to the next.
        Try

            ' Set the status of the task and save to db
            If Not SetTaskRunning() Then Exit Sub

            ' Only direct subfolders of FilePath are searched. An empty result logs a warning and
            ' ends the run, and the outer Finally still marks the run completed.
            Dim entityDir() As String = Directory.GetDirectories(_filePath, _directorySearchPattern)
            If entityDir.Length <= 0 Then
                MxLogger.LogWarning(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing", Nothing, "Error: [ProcessTask] No directories in:[{0}] match search pattern:[{1}].", _filePath, _directorySearchPattern)
                Log(0, String.Format("Error: [ProcessTask] No directories in:[{0}] match search pattern:[{1}].", _filePath, _directorySearchPattern))
                Exit Sub
            End If

            For Each strDir As String In entityDir
                ' Notice that the method is Pan. but we do processing for all PoS.

                Dim processSucceeded As Boolean = True
                Try
                    If Not _customProcess Then

                        ' Parse the entity id from directory name
                        If Not ParseEntityID(strDir) Then
                            ' Continue For leaves through the Finally, so a folder whose name
                            ' fails to parse still has its REG1 and PLU files archived under
                            ' Archive.
                            Continue For
                        End If

                        ' Various Queue Records get stored here for REG1 and PLU files
                        ' for a transaction.  After processing all files, the entire 
                        ' transaction is sent in a single message
                        _recordsEatIn = New List(Of QueueRecord)
                        _recordsTakeOut = New List(Of QueueRecord)

                        ' Read and process REG1 file in Entity directory
                        ProcessREG1(strDir)

                        ' Read and process PLU file in Entity directory
                        ProcessPLU(strDir)

                        ' REG1 rows come before PLU rows in the eat-in list, and SendMessage
                        ' numbers rows in list order. Both sends always run, and a failure in
                        ' either one marks the folder for Errors.
                        If Not SendMessage(_recordsEatIn, _transactionID, _transactionDate, _eatInTotal, _eatInTransactionCount, MxEnums.PosServiceType.EatIn) Then
                            processSucceeded = False
                        End If

                        If Not SendMessage(_recordsTakeOut, _transactionID, _transactionDate, _takeOutTotal, _takeOutTransactionCount, MxEnums.PosServiceType.Default) Then
                            processSucceeded = False
                        End If
                    Else
                        ' In custom mode, the folder name is a store code and the entity id comes
                        ' from its poll configuration; a folder with no configuration is skipped.
                        If Not ParseStoreDirectory(strDir) Then
                            Continue For
                        End If

                        ' Must run before ProcessJournalData, which reads the register positions
                        ' to drop excluded registers.
                        GetRegisters()

                        ' Process files put out by custom code
                        ' XXXX_ABCR.TXT files are for registers
                        ' ejv_POS.csv file is for transactions in journal

                        ' Read and process register files in Entity directory
                        ProcessCustomRegisterData(strDir)

                        ' Read and process journal files in Entity directory
                        ProcessJournalData(strDir)
                    End If
                Catch ex As Exception
                    MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing", Nothing, "Directory:{0} Exception:{1}", strDir, ex.ToString())
                    Log(0, String.Format("Exception: [ProcessTask] {0}", ex.ToString))
                    processSucceeded = False
                Finally
                    ' Runs in both modes, after any exception or Continue For. The custom files
                    ' are archived one by one inside their own methods, so only the REG1 and PLU
                    ' names are passed here.
                    ArchiveRegisterFiles(strDir, If(processSucceeded, "Archive", "Errors"))
                End Try

            Next

        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing", Nothing, "Exception:{0}", ex.ToString())
            Log(0, String.Format("Exception: [ProcessTask] {0}", ex.ToString))
        Finally
            ' A run that could not take its lock is left in Err, not recorded as completed.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try

    End Sub

    Private Function ParseEntityID(ByVal entityDir As String) As Boolean
        ' Every S is removed, not only the first, and the match is case-sensitive. S102 gives 102
        ' and S10S2 also gives 102, while s102 keeps its s and is rejected; the accepted text is
        ' assigned to the Integer by implicit conversion.
        Dim entityIDStr As String = System.IO.Path.GetFileName(entityDir).Replace("S", "")
        If IsNumeric(entityIDStr) Then
            _entityID = entityIDStr
            Return True
        End If
        Return False
    End Function

    Private Function ParseStoreDirectory(ByVal storeDirectory As String) As Boolean
        ' On a folder path with no trailing separator, GetFileName returns the folder's own name,
        ' and that name is used as the store code.
        Dim polledCode As String = Path.GetFileName(storeDirectory)
        If Not String.IsNullOrEmpty(polledCode) Then
            Dim config As PollConfiguration = PollConfigurationService.GetPollConfiguration_ByPOSStoreCode(polledCode)
            If config Is Nothing Then
                Return False
            Else
                _entityID = config.EntityID
                Return True
            End If
        End If

        Return False
    End Function

    Private Sub ArchiveRegisterFiles(ByVal entityDir As String, ByVal archiveDir As String)
        ' Both file names are passed for every folder, with archiveDir given as the subfolder
        ' argument.
        ManageFiles.ArchiveFile(Path.Combine(entityDir, _filenameREG1), ManageFiles.ArchiveFolderStyle.CustomSubFolder, ManageFiles.ArchiveFileNameStyle.AppendDateTime, archiveDir)
        ManageFiles.ArchiveFile(Path.Combine(entityDir, _filenamePLU), ManageFiles.ArchiveFolderStyle.CustomSubFolder, ManageFiles.ArchiveFileNameStyle.AppendDateTime, archiveDir)
    End Sub

    Private Sub ArchiveCustomDataFile(ByVal fileName As String, ByVal archiveDir As String)
        ManageFiles.ArchiveFile(fileName, ManageFiles.ArchiveFolderStyle.CustomSubFolder, ManageFiles.ArchiveFileNameStyle.AppendDateTime, archiveDir)
    End Sub

    Private Sub GetRegisters()
        Try
            ' The dictionary is replaced before the lookup, so a store with no registers, or a
            ' failed lookup, never keeps the previous store's positions. A failure part way
            ' through leaves the rows read so far.
            _registerLocation = New Dictionary(Of Integer, String)()
            Dim registers As DataSet = PollPOSRegisterService.GetByEntityIDPollPOSID(_entityID, _posId)

            If registers Is Nothing Then
                Exit Sub
            End If

            For Each registersRow As DataRow In registers.Tables(0).Rows
                Dim registerId As Integer = MxDataUtility.IntegerValue(registersRow("RegisterID"), 0)
                Dim registerLocation As String = MxDataUtility.StringValue(registersRow("RegisterPosition"), String.Empty)
                ' Ids of 0 or less and blank positions are skipped; for a repeated id the first
                ' row's position is kept.
                If registerId > 0 AndAlso Not String.IsNullOrEmpty(registerLocation) AndAlso Not _registerLocation.ContainsKey(registerId) Then
                    _registerLocation.Add(registerId, registerLocation)
                End If
            Next

        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 registers", Nothing, "Exception:{0}", ex.ToString())
            Log(0, String.Format("Exception: [GetRegisters] {0}", ex.ToString))
        End Try
    End Sub

    Private Sub ProcessREG1(ByVal filePath As String)

        Dim rs As DataSet = Nothing
        Dim queryResult As String = String.Empty

        ' Only the counter and total are read, because the meaning of a row comes from its
        ' position and not from a key column.
        Dim sql As String = String.Format("SELECT REG_CNTR, REG_TOTAL FROM {0}", _filenameREG1)

        ' A failed query throws with the helper's message; ProcessTask catches it, so the folder's
        ' files go to Errors.
        If RENVATECLocalGeneric_ListAll(_connectionString.Replace(_replacementString, filePath), sql, "REG1", rs, queryResult) Then
            If rs IsNot Nothing AndAlso rs.Tables.Count > 0 Then
                Dim index As Integer = 0
                For Each r As DataRow In rs.Tables("REG1").Rows
                    ' The position counter advances before the zero check, so skipped rows keep
                    ' later rows aligned with IndexREG1. The third row still maps to FWASTE even
                    ' if the second row was all zeros.
                    index += 1
                    Dim regCounter As Integer = MxDataUtility.IntegerValue(r("REG_CNTR"), 0)
                    Dim regTotal As Integer = MxDataUtility.IntegerValue(r("REG_TOTAL"), 0)
                    If regTotal <> 0 OrElse regCounter <> 0 Then
                        Try
                            ' A position with no member gives Nothing, the Enabled access throws,
                            ' and the empty Catch drops the row. A mapped but disabled position,
                            ' such as row 2 (GROSSTL), is dropped by the If instead.
                            Dim enumMap = EnumMapping.GetMapping(CType(index, IndexREG1))
                            If enumMap.Enabled Then
                                ' The counter becomes Quantity and the total becomes Amount; the
                                ' record carries the mapped PollItem label and PollItemID 0.
                                _recordsEatIn.Add(New QueueRecord(enumMap.RecordType, enumMap.RecordSubType, _transactionDate, enumMap.PollItem, 0, regCounter, regTotal))
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Else
            Throw New Exception(queryResult)
        End If

    End Sub

    Private Sub ProcessPLU(ByVal filePath As String)

        Dim rs As DataSet = Nothing
        Dim queryResult As String = String.Empty
        ' The WHERE clause never returns rows whose SOLD_CNT and TOTAL_SLD are both zero, so a row
        ' with only a promotion count is not read.
        Dim sql As String = String.Format("SELECT * FROM {0} WHERE (SOLD_CNT <> 0) OR (TOTAL_SLD <> 0)", _filenamePLU)

        If RENVATECLocalGeneric_ListAll(_connectionString.Replace(_replacementString, filePath), sql, "PLU", rs, queryResult) Then
            If rs IsNot Nothing AndAlso rs.Tables.Count > 0 Then
                Dim index As Integer = 0
                For Each r As DataRow In rs.Tables("PLU").Rows
                    index += 1
                    Dim soldCount As Integer = MxDataUtility.IntegerValue(r("SOLD_CNT"), 0)
                    Dim promoCount As Integer = MxDataUtility.IntegerValue(r("PROM_CNT"), 0)
                    Dim totalSold As Integer = MxDataUtility.IntegerValue(r("TOTAL_SLD"), 0)
                    Dim pluItemCode As Integer = MxDataUtility.IntegerValue(r("PLU_CODE"), 0)

                    If soldCount <> 0 OrElse totalSold <> 0 Then
                        ' The PLU code goes out both as text and as the numeric PollItemID. A
                        ' nonzero promotion count adds a second F/Promo record with zero amount.
                        _recordsEatIn.Add(New QueueRecord("I", String.Empty, _transactionDate, pluItemCode.ToString, pluItemCode, soldCount, totalSold))
                    End If
                    If promoCount <> 0 Then
                        _recordsEatIn.Add(New QueueRecord("F", "Promo", _transactionDate, pluItemCode.ToString, pluItemCode, promoCount, 0))
                    End If
                Next
            End If
        Else
            Throw New Exception(queryResult)
        End If

    End Sub

    ' Takes a string and returns only alpha characters and spaces 
    ' Example INPUT: "CASH TD 123412341234"
    ' Example OUTPUT: "CASH TD "
    Private Function StripNonAlpha(ByVal inString As String) As String
        ' Only A–Z and a–z survive, and spaces are removed too, so "CASH TD 123412341234" becomes
        ' "CASHTD", the IndexREG1 member name that Enum.Parse needs. Nothing or empty input is
        ' returned unchanged.
        If String.IsNullOrEmpty(inString) OrElse inString.Length <= 0 Then
            Return inString
        End If

        Dim outString As String = String.Empty
        For Index As Integer = 0 To (inString.Length - 1)
            If IsAlpha(inString.Chars(Index)) Then
                outString += inString.Chars(Index)
            End If
        Next
        Return outString
    End Function

    Private Function IsAlpha(ByVal sChr As String) As Boolean
        ' The Char argument widens to a one-character String. The pattern accepts only ASCII
        ' letters, so digits, spaces, punctuation and accented letters all fail.
        Return sChr Like "[A-Za-z]"
    End Function

    Private Function MapServiceType(ByVal serviceType As String) As MxEnums.PosServiceType

        Dim type As MxEnums.PosServiceType = MxEnums.PosServiceType.Default

        ' Matching is on the exact text: "IN" gives EatIn and "DRIVE THRU" gives DriveThru. "TAKE
        ' OUT", and any unknown or padded value, stays Default.
        Select Case serviceType
            Case "DRIVE THRU"
                type = MxEnums.PosServiceType.DriveThru
            Case "IN"
                type = MxEnums.PosServiceType.EatIn
            Case "TAKE OUT"
                type = MxEnums.PosServiceType.Default
        End Select

        Return type

    End Function

    Private Function GetRegisterId(ByVal transactionId As String) As Integer

        Dim registerId As Integer = 0

        ' Format is "012813-1"
        Try
            ' For "012813-1" the parts are "012813" and "1", and the last character of the first
            ' part, 3, becomes the register id. An id without exactly one hyphen, or ending in a
            ' non-digit, gives 0; Nothing throws inside the Try and also gives 0.
            Dim parts As String() = transactionId.Split("-"c)
            If parts.Length = 2 AndAlso parts(0).Length > 0 Then
                Integer.TryParse(parts(0)(parts(0).Length - 1), registerId)
            End If
        Catch ex As Exception
        End Try

        Return registerId
    End Function

    Private Sub ProcessCustomRegisterData(ByVal filePath As String)

        Try

            ' Get all files ending with the register suffix ("ABCR.TXT")
            Dim dirInfo As DirectoryInfo = New DirectoryInfo(Path.GetDirectoryName(filePath & "\"))
            ' Appending "\" makes GetDirectoryName return the folder itself, and GetFileName
            ' leaves the pattern unchanged, so this lists the *ABCR.TXT files directly inside the
            ' store folder.
            Dim fis As FileInfo() = dirInfo.GetFiles(Path.GetFileName("*" & _registerFilenameSuffix))

            If fis.Length <= 0 Then
                Exit Sub
            End If

            For Each fi As FileInfo In fis

                Dim processSucceeded As Boolean = True
                ' The record list, date, total and count start fresh for each file, so each
                ' register file becomes its own message.
                Dim records As New List(Of QueueRecord)

                Dim regDate As Date
                Dim total As Decimal = 0
                Dim transactionCount As Integer = 0

                If Not ProcessCustomRegisterFile(fi.FullName, fi.CreationTime, records, regDate, total, transactionCount) Then
                    processSucceeded = False
                Else
                    If records.Count > 0 Then
                        ' The transaction id is the register date's yyyyMMdd digits read as one
                        ' number. The H record that SendMessage inserts carries the NETSALE total
                        ' and count and the POSDeviceSales type.
                        _transactionID = CLng(regDate.ToString("yyyyMMdd"))
                        If Not SendMessage(records, _transactionID, regDate, total, transactionCount, MxEnums.PosServiceType.POSDeviceSales) Then
                            processSucceeded = False
                        End If
                    End If
                End If

                ' Every listed file is archived. One that yields no records counts as a success
                ' and goes to Archive.
                ArchiveCustomDataFile(fi.FullName, If(processSucceeded, "Archive", "Errors"))

            Next

        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing", Nothing, "Custom data exception getting files to process from path:{0}. Exception:{1}", filePath, ex.ToString())
            Log(0, String.Format("Exception: [ProcessTask] - Custom data exception getting files to process from path:{0}. Exception:{1}", filePath, ex.ToString()))
        End Try

    End Sub

    Private Function ProcessCustomRegisterFile(ByVal fileName As String, ByVal fileCreationDate As Date, ByVal records As List(Of QueueRecord), ByRef regDate As Date, ByRef total As Decimal, ByRef transactionCount As Integer) As Boolean

        ' No header is used for register files.
        Dim success As Boolean = True

        Try

            ' Filename is the day number and month of data in the file. One file per month.
            ' It doesn't include the year so we use the year from the file creation date.

            Dim year As Integer = fileCreationDate.Year
            Dim nameOnly As String = Path.GetFileName(fileName)
            ' The text before the suffix must be exactly ddMM. Any other shape throws, and so does
            ' a name whose suffix differs in case, because IndexOf returns -1 and Substring
            ' rejects it. In both cases the outer Catch returns False.
            regDate = DateTime.ParseExact(nameOnly.Substring(0, nameOnly.IndexOf(_registerFilenameSuffix)) + year.ToString(), "ddMMyyyy", Nothing)

            ' Handle January 1st after December of year
            If DateTime.Compare(regDate, DateTime.Now) > 0 Then
                ' A parsed date later than now means the file holds last year's data created in
                ' the new year, so one year is taken off. A file named 3112 created in early
                ' January first parses to the coming December and is moved back a year.
                regDate = regDate.AddYears(-1)
                MxLogger.LogWarning(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing", Nothing, "Custom data warning. Date of file is incorrect, changing year from {0} to {1}", year, year - 1)
                Log(0, String.Format("Warning: [ProcessTask] - Custom data warning. Date of file is incorrect, changing year from {0} to {1}", year, year - 1))
            End If

            Using csvFile As New CsvReader(System.IO.File.OpenRead(fileName), False, True)
                While csvFile.ReadNextRow

                    ' Just add records for each row
                    If csvFile.FieldCount >= 2 Then

                        ' Column 0 holds the RECORD_TYPE
                        Dim recordType As String = csvFile.GetItem(0).Trim()

                        ' Column 1 holds the quantity or count
                        Dim quantity As Decimal = 0
                        Dim countData As String = String.Empty

                        countData = csvFile.GetItem(1)
                        If Not String.IsNullOrEmpty(countData) Then
                            countData = countData.Trim()
                        End If

                        ' A non-numeric or blank quantity or amount stays 0 instead of failing the
                        ' row.
                        If IsNumeric(countData) Then
                            quantity = CType(countData, Decimal)
                        End If

                        ' Column 2 holds the amount
                        Dim amount As Decimal = 0
                        Dim amountData As String = String.Empty

                        amountData = csvFile.GetItem(2)
                        If Not String.IsNullOrEmpty(amountData) Then
                            amountData = amountData.Trim()
                        End If

                        If IsNumeric(amountData) Then
                            amount = CType(amountData, Decimal)
                        End If

                        Try
                            ' Every non-letter is stripped before the lookup, so "NET SALE 45"
                            ' matches NETSALE. Names must match case exactly, and an unknown name
                            ' throws, so the empty Catch skips only that row.
                            Dim index = CType([Enum].Parse(GetType(IndexREG1), StripNonAlpha(recordType)), IndexREG1)
                            Dim enumMap = EnumMapping.GetMapping(index)
                            If enumMap.Enabled Then
                                ' Unlike ProcessREG1, PollItem keeps the row's own trimmed text
                                ' rather than the mapped label, and PollItemID is 0.
                                records.Add(New QueueRecord(enumMap.RecordType, enumMap.RecordSubType, regDate, recordType, 0, quantity, amount))
                            End If

                            ' Total and Count
                            If index = IndexREG1.NETSALE Then
                                ' NETSALE is mapped as not enabled, so it is never queued as a
                                ' record, yet its amount and quantity become the message total and
                                ' count. A repeated NETSALE row overwrites the earlier one, and
                                ' Convert.ToInt32 rounds half to even, so 2.5 gives 2.
                                total = amount
                                transactionCount = Convert.ToInt32(quantity)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End While
            End Using

        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing", Nothing, "Custom data file exception. File:{0} Exception:{1}", fileName, ex.ToString())
            Log(0, String.Format("Exception: [ProcessTask] - Custom data file processing: {0}", ex.ToString()))
            ' Returning False sends the file to Errors. Records gathered before the failure are
            ' not sent, because the caller checks this result first.
            success = False
        End Try

        Return success

    End Function

    Private Sub ProcessJournalData(ByVal filePath As String)

        Try

            ' Think of a Dictionary as a file or a table. 
            ' Just like you would have multiple files on your hard drive or tables in a database you can have many keys in a Dictionary.
            ' pollTransactions represents journal table. Key is the TransactionID. Value is the records for the transaction.
            ' Each TransactionID can have multiple records of differents types such as Header, TraceItem and other.

            ' An set of record in the journal. The key is a TransactionID.
            Dim pollTransactions As Dictionary(Of String, List(Of QueueRecord)) = New Dictionary(Of String, List(Of QueueRecord))()

            ' Get all files ending with the journal suffix ("ejv_POS.csv")
            Dim dirInfo As DirectoryInfo = New DirectoryInfo(Path.GetDirectoryName(filePath & "\"))
            Dim fis As FileInfo() = dirInfo.GetFiles(Path.GetFileName("*" & _journalFilenameSuffix))

            If fis.Length <= 0 Then
                Exit Sub
            End If

            For Each fi As FileInfo In fis

                Dim processSucceeded As Boolean = True

                ' Process each file. This method will read the file and add each row
                ' to a new record in the journalData Dictionary, emptied for each file
                pollTransactions.Clear()

                ' A file that fails to load is not sent at all. A loaded file is sent one
                ' transaction at a time, so one failing transaction sends the file to Errors even
                ' though the others were already queued.
                If Not ProcessJournalFile(fi.FullName, pollTransactions) Then
                    processSucceeded = False

                Else ' Success loading

                    If Not SendJournalData(pollTransactions) Then
                        processSucceeded = False

                    End If

                End If

                ' Each journal file is archived right after its own send, so a later file's
                ' failure does not change an earlier file's folder.
                ArchiveCustomDataFile(fi.FullName, If(processSucceeded, "Archive", "Errors"))

            Next

        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing", Nothing, "Journal data exception getting files to process from path:{0}. Exception:{1}", filePath, ex.ToString())
            Log(0, String.Format("Exception: [ProcessTask] - Journal data exception getting files to process from path:{0}. Exception:{1}", filePath, ex.ToString()))
        End Try

    End Sub

    Private Function ProcessJournalFile(ByVal fileName As String, journalData As Dictionary(Of String, List(Of QueueRecord))) As Boolean

        Dim success As Boolean = True

        Try

            ' Each part of the Queuerecord is gathered
            Using csvFile As New CsvReader(System.IO.File.OpenRead(fileName))

                ' Parse the file into its two main parts. The first is the Header, the other is a list of items
                While csvFile.ReadNextRow

                    ' Column 0 decides the kind of row; any value other than T or TR falls through
                    ' the Select untouched.
                    Dim type As String = csvFile.GetItem(0)

                    Select Case type
                        Case _recordTypeHeader

                            ' A second header for an id already seen is ignored entirely. The
                            ' first header's date, type and total stand, and later items still
                            ' attach to it.
                            Dim headerTransactionID As String = csvFile.GetItem(1)

                            ' When creating a new header record, make sure it didn't already exist
                            If Not journalData.ContainsKey(headerTransactionID) Then

                                ' Add a new item into the record dictionary                            
                                journalData.Add(headerTransactionID, New List(Of QueueRecord))

                                Dim serviceType As String = csvFile.GetItem(3)
                                Dim mappedServiceType As MxEnums.PosServiceType = MapServiceType(serviceType)
                                ' The H record is added first, so element 0 of every list is the
                                ' header: items take their date from it, and SendJournalData reads
                                ' its register and service type. The H record has zero quantity
                                ' and amount, keeps the service text as PollItem and takes column
                                ' 5 as PollItemID. The TransactionTotal record after it carries
                                ' count 1 and the column 4 total.
                                Dim registerId As Integer = GetRegisterId(headerTransactionID)

                                ' [H] record 
                                journalData(headerTransactionID).Add(New QueueRecord("H", String.Empty, CType(csvFile.GetItem(2), DateTime), serviceType, CType(csvFile.GetItem(5), Integer), 0, 0, registerId, mappedServiceType))

                                ' Transaction total
                                journalData(headerTransactionID).Add(New QueueRecord("F", "TransactionTotal", CType(csvFile.GetItem(2), DateTime), serviceType, 0, 1, CType(csvFile.GetItem(4), Decimal), registerId, mappedServiceType))

                                ' Transaction discount - allow exceptions for CDate and CDec
                                Dim discount As Decimal = CDec(csvFile.GetItem(5))
                                ' A nonzero discount adds an F/Discount record built with the
                                ' short constructor, so its register id is 0 and its service type
                                ' Default. A column that cannot be converted throws and fails the
                                ' whole file.
                                If discount <> 0 Then
                                    journalData(headerTransactionID).Add(New QueueRecord("F", "Discount", CType(csvFile.GetItem(2), DateTime), csvFile.GetItem(3), 0, 1, discount))
                                End If

                            End If

                        Case _recordTypeItem
                            Dim itemTransactionID As String = csvFile.GetItem(1)

                            ' An item is kept only if its header has already been read in
                            ' this file. An item before its header is dropped.
                            If journalData.ContainsKey(itemTransactionID) Then
                                ' Items take quantity from column 2, description from column 3 and
                                ' price from column 4. Any value that cannot be converted aborts
                                ' the whole file.
                                Dim registerId As Integer = GetRegisterId(itemTransactionID)
                                ' Add message to the record from [ITEM SALE] message
                                journalData(itemTransactionID).Add(New QueueRecord("I", String.Empty, journalData(itemTransactionID)(0).TransactionDate, csvFile.GetItem(3), 0, CType(csvFile.GetItem(2), Decimal), CType(csvFile.GetItem(4), Decimal), registerId, MxEnums.PosServiceType.Default))
                            End If

                    End Select

                End While

            End Using

        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing", Nothing, "Journal data file exception. File:{0} Exception:{1}", fileName, ex.ToString())
            Log(0, String.Format("Exception: [ProcessTask] - Journal data file processing: {0}", ex.ToString()))
            success = False
        End Try

        Return success

    End Function

    Private Function SendJournalData(journalData As Dictionary(Of String, List(Of QueueRecord))) As Boolean

        Dim success As Boolean = True

        For Each transactionId As String In journalData.Keys

            Try
                Dim header As QueueRecord = journalData(transactionId)(0)

                ' The part before the hyphen becomes the transaction number, so "012813-1" gives
                ' 12813 and the leading zero is lost. A non-numeric part throws, and only this
                ' transaction is skipped and marked failed.
                Dim registerTransactionId As Long = CType(transactionId.Split("-"c)(0), Long)

                ' This is done at the end to make sure we have all the data for the transaction before sending it

                If _registerLocation.ContainsKey(header.RegisterId) AndAlso _registerLocation(header.RegisterId) = _excludeLocation Then
                    ' Transactions from a register whose position is exactly Order Taker are not
                    ' sent and do not count as failures; registers missing from the map are sent.
                    Continue For
                End If

                ' insertHeaderRecord is False because the H record is already first. With no
                ' header inserted, the amount and count arguments go unused, while RegisterId and
                ' ServiceType are written to every row of the message.
                If Not SendMessage(journalData(transactionId), registerTransactionId, header.TransactionDate, header.Amount, Convert.ToInt32(header.Quantity), header.ServiceType, header.RegisterId, False) Then
                    success = False
                End If

            Catch ex As Exception
                MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 Sending", Nothing, "Journal data sending. Exception:{0}", ex.ToString())
                Log(0, String.Format("Exception: [ProcessTask] - Journal data sending: {0}", ex.ToString()))
                success = False
            End Try

        Next

        Return success

    End Function

    ''' <summary>
    ''' Turns a record list into a one-table DataSet and queues it as a single mxPolledData_Message.
    ''' An empty list sends nothing and still returns True. Any exception is logged and returns
    ''' False, so callers archive to Errors.
    ''' </summary>
    Private Function SendMessage(ByVal records As List(Of QueueRecord), ByVal transactionID As Long, ByVal transactionDate As Date, ByVal total As Decimal, ByVal transactionCount As Integer, ByVal serviceType As MxEnums.PosServiceType, Optional registerId As Integer = 0, Optional ByVal insertHeaderRecord As Boolean = True) As Boolean

        Dim ds As DataSet = New DataSet()
        Dim dt As DataTable = New DataTable()

        Try
            If records.Count > 0 Then

                If insertHeaderRecord Then
                    ' Add the Header queue record at the beginning of the list so it aligns with the TransactionID, TransactionDate, TransactionTotal and Transaction count as specified from the REG1 files.
                    ' Clerk ID is none since the totals for the register file are not clerk based.
                    Dim headerQueueRecord As New QueueRecord("H", String.Empty, transactionDate, String.Empty, 0, CDec(transactionCount), total, registerId, serviceType)
                    ' Inserting at position 0 changes the caller's list. The header carries the
                    ' transaction count as its Quantity and the total as its Amount.
                    records.Insert(0, headerQueueRecord)
                End If

                ' Fourteen columns in fixed order. PollAmount and PollCount are Double, so the
                ' records' Decimal values are converted as the rows are filled.
                Dim column As DataColumn = New DataColumn()
                column.DataType = Type.GetType("System.String")
                column.ColumnName = "RecordType"
                column.AllowDBNull = False
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.String")
                column.ColumnName = "RecordSubType"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Int32")
                column.ColumnName = "EntityId"
                column.AllowDBNull = False
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Int32")
                column.ColumnName = "RegisterId"
                column.AllowDBNull = False
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.String")
                column.ColumnName = "PollDate"
                column.AllowDBNull = False
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Double")
                column.ColumnName = "PollAmount"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Double")
                column.ColumnName = "PollCount"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Int32")
                column.ColumnName = "TransactionId"
                column.AllowDBNull = False
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Int32")
                column.ColumnName = "ClerkId"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.String")
                column.ColumnName = "ClerkName"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Int64")
                column.ColumnName = "PLUCodeId"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.String")
                column.ColumnName = "PLUCode"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Int32")
                column.ColumnName = "SequenceNo"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = Type.GetType("System.Int32")
                column.ColumnName = "Flag"
                column.AllowDBNull = True
                dt.Columns.Add(column)

                For i As Integer = 0 To (records.Count - 1)

                    Dim dr As DataRow = dt.NewRow()
                    Dim record As QueueRecord = records.Item(i)

                    dr.Item("RecordType") = record.RecordType
                    ' Column lookup by name falls back to a case-insensitive match, so
                    ' "RecordsubType" fills the RecordSubType column.
                    dr.Item("RecordsubType") = record.RecordSubType
                    ' Entity, transaction and register come from the task and the call rather than
                    ' from the record, so every row of one message shares them.
                    dr.Item("EntityId") = _entityID
                    dr.Item("TransactionId") = transactionID
                    dr.Item("RegisterId") = registerId
                    ' The month abbreviation follows the current culture, because no format
                    ' provider is given.
                    dr.Item("PollDate") = record.TransactionDate.ToString("dd-MMM-yyyy HH:mm:ss")
                    dr.Item("PollAmount") = record.Amount
                    dr.Item("PollCount") = record.Quantity
                    dr.Item("ClerkId") = 0
                    dr.Item("ClerkName") = String.Empty
                    dr.Item("PLUCodeId") = record.PollItemID
                    dr.Item("PLUCode") = record.PollItem
                    ' Flag holds the call's numeric service type on every row, even for records
                    ' built with their own ServiceType.
                    dr.Item("Flag") = CInt(serviceType)
                    dr.Item("SequenceNo") = i 'ensures the sort order is based on insertion order (the message headers support full re-ordering for processing).
                    record = Nothing

                    dt.Rows.Add(dr)

                Next

                ds.Tables.Add(dt)

                ' The name of the queue number correspond to the POS. So instead of hardcoding the number 210 or 23 hard coded each instance, code it in _messageQueueNumber.
                If _salesQueue Is Nothing Then
                    ' Built once per task instance, on the first non-empty send, and kept in
                    ' _salesQueue from then on.
                    _salesQueue = New MxMessageQueue(Of mxPolledData_Message)(MxQueueType.Transactional, _messageQueueNumber)
                End If

                ' Send the complete transaction
                _salesQueue.Send(New mxPolledData_Message(ds, _posType, _posId, _salesQueue.Database), "AutoGenerated")
            End If

            Return True

        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Processing, 0, "Pan5500 processing - SendMessage error", Nothing, "{0}", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes this task's row by NameId and Name; a negative service result means failure and is
    ''' logged as such.
    ''' </summary>
    Public Function DeleteFromDatabase() As Boolean
        If TaskService.DeletePanasonic(NameId, Name) < 0 Then
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Database, 0, "Pan5500 delete", Nothing, "Failed to delete panasonic task from database. NameID:[{0}] Name:[{1}]", NameId, Name)
            Log(String.Format("Failed to delete panasonic task from database. NameID:[{0}] Name:[{1}]", NameId, Name))
            Return False
        Else
            MxLogger.LogInformation(MxLogger.LogCategory.Tasks, MxLogger.EventId.Database, 0, "Pan5500 delete", Nothing, "Deleted panasonic task from database. NameID:[{0}] Name:[{1}]", NameId, Name)
            Log(String.Format("Deleted panasonic task from database. NameID:[{0}] Name:[{1}]", NameId, Name))
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes the current settings, including any changed through the properties, to the existing
    ''' row; a negative result means failure.
    ''' </summary>
    Public Function UpdateDatabase() As Boolean
        If TaskService.UpdatePanasonic(NameId, Name, Description, _filePath, _messageQueueNumber, _customProcess, LogDebugLevel, LogEnabled, RunAsync, AutoMode) < 0 Then
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Database, 0, "Pan5500 update", Nothing, "Failed to update panasonic task in the database. NameID:[{0}] Name:[{1}]", NameId, Name)
            Log(String.Format("Failed to update panasonic task in the database. NameID:[{0}] Name:[{1}]", NameId, Name))
            Return False
        Else
            MxLogger.LogInformation(MxLogger.LogCategory.Tasks, MxLogger.EventId.Database, 0, "Pan5500 update", Nothing, "Updated panasonic task in the database. NameID:[{0}] Name:[{1}]", NameId, Name)
            Log(String.Format("Updated panasonic task in the database. NameID:[{0}] Name:[{1}]", NameId, Name))
            Return True
        End If
    End Function

    Public Function WriteToDatabase() As Boolean
        ' NameId is overwritten with the new row's id. Zero or less means the insert failed, and
        ' NameId keeps that value.
        NameId = TaskService.AddPanasonic(Name, Description, _filePath, _messageQueueNumber, _customProcess, LogDebugLevel, LogEnabled, RunAsync, AutoMode)

        If NameId <= 0 Then
            MxLogger.LogError(MxLogger.LogCategory.Tasks, MxLogger.EventId.Database, 0, "Pan5500 add", Nothing, "Failed to add panasonic task in the database. Name:[{0}] Description:[{1}]", Name, Description)
            Log(String.Format("Failed to add panasonic task in the database. Name:[{0}] Description:[{1}]", Name, Description))
            Return False
        Else
            MxLogger.LogInformation(MxLogger.LogCategory.Tasks, MxLogger.EventId.Database, 0, "Pan5500 add", Nothing, "Added new panasonic task to the database. NameID:[{0}] Name:[{1}]", NameId, Name)
            Log(String.Format("Added new panasonic task to the database. NameID:[{0}] Name:[{1}]", NameId, Name))
            Return True
        End If
    End Function
#End Region

End Class
