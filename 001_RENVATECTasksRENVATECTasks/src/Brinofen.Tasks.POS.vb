' Reads register sales reports from a folder, turns the totals in each file into rows of a data
' set and sends that set to a message queue. ProcessTask walks each file matching FileMask in
' FilePath. ParseFileData reads the file's store number, date and key lines into a list of
' KeyDetail copies, taken from the fileKeys table that InitFileKeys fills when the object is
' built. AddMessage then builds one table from that list and sends it. The store number must
' resolve to an entity id before anything is sent; a file that fails any step is archived under
' Error, and all others under Archive. The queue object is created on the first send and reused
' for the rest of the object's life.
#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region

#Region " Imports "

Imports System
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.xml.XPath
Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.RENVATECUtils
Imports RENVATEC.Utilities.RENVATECEnums

Imports Mx.Data
Imports Brinofen.Common
Imports Brinofen.Common.NetUtilities
Imports Brinofen.Common.StringUtilities

Imports Mx
Imports Mx.Configuration
Imports Mx.Services
Imports Mx.BusinessObjects

Imports Mx.Polling
Imports Mx.Polling.POSixml

Imports Mx.BusinessObjects.Ordering
Imports Mx.BusinessObjects.AssetManagement
Imports RENVATEC.BusinessObjects
Imports RENVATEC.Services.MMSPOS

#End Region

''' <summary>
''' Status, SetTaskRunning, SetTaskCompleted and LogEnabled are inherited from Task, since none of
''' them is declared here.
''' </summary>
Public Class TaskPanasonic
    Inherits Task

#Region " Enumerations "

    ''' <summary>
    ''' The member name becomes the RecordType text of each row. Nothing maps to an empty string,
    ''' and AddMessage drops entries that have it.
    ''' </summary>
    Private Enum RecordType
        [Nothing]
        I
        H
        F
        C
    End Enum

    Private Enum RecordSubType
        [Nothing]
        Payment
        Tax
        Discount
        Rounding
        Waste
        PaidIn
        PaidOut
        GiftCertificate
        Coupons
    End Enum

#End Region

#Region " Members "

    ''' <summary>
    ''' Holds one KeyDetail per report key, shared for the life of the task. Each parsed line
    ''' adds a copy of its key's entry to that file's keyData.
    ''' </summary>
    Private fileKeys As New Dictionary(Of String, KeyDetail)
    ''' <summary>
    ''' Search pattern given to Directory.GetFiles together with _filePath.
    ''' </summary>
    Private _fileMask As String
    ''' <summary>
    ''' Folder scanned for reports; its Archive and Error subfolders are the archive targets for
    ''' processed files.
    ''' </summary>
    Private _filePath As String
    ''' <summary>
    ''' Read only when the shared queue is first built, so setting it after the first send does not
    ''' change that queue.
    ''' </summary>
    Private _messageQueueNumber As Int32

    ''' <summary>
    ''' Register type used both to look up _posId and as the POS type in every queued message.
    ''' </summary>
    Private _posType As String = "PANASONIC"
    ''' <summary>
    ''' Stays 0 until a constructor looks it up; each constructor does so after InitFileKeys.
    ''' </summary>
    Private _posId As Integer = 0

#End Region

#Region " Properties "

    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Set(ByVal value As String)
            _filePath = value
        End Set
    End Property

    Public Property FileMask() As String
        Get
            Return _fileMask
        End Get
        Set(ByVal value As String)
            _fileMask = value
        End Set
    End Property

    Public Property MessageQueueNumber() As Int32
        Get
            Return _messageQueueNumber
        End Get
        Set(ByVal value As Int32)
            _messageQueueNumber = value
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Each constructor calls InitFileKeys exactly once, because a second call would throw on the
    ''' duplicate dictionary keys.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitFileKeys()
        _posId = Mx.Services.PollPOSService.GetPollPosIdByRegisterType(_posType)
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
        InitFileKeys()
        _posId = Mx.Services.PollPOSService.GetPollPosIdByRegisterType(_posType)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean, ByVal FilePath As String, ByVal FileMask As String, ByVal MessageQueueNumber As Int32)
        ' Only this constructor disables logging.
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
        Me.LogEnabled = False
        Me._filePath = FilePath
        Me._fileMask = FileMask
        Me._messageQueueNumber = MessageQueueNumber

        InitFileKeys()

        'Get the POS ID for Panasonic Files
        _posId = Mx.Services.PollPOSService.GetPollPosIdByRegisterType(_posType)
    End Sub

#End Region

#Region " Methods "
    ''' <summary>
    ''' Handles every matching file in one pass, one at a time, then marks the task completed unless
    ''' it is in error. Failures inside a file are caught per file, so one bad report does not stop
    ''' the others.
    ''' </summary>
    Public Overrides Sub ProcessTask()
        Try
            ' When SetTaskRunning returns False, the Finally below leaves the task in Err.
            If Not SetTaskRunning() Then Return

            ' GetFiles takes its listing once, so files that arrive during the loop wait for the
            ' next run. A missing folder throws here, outside the per-file Try, and the exception
            ' leaves ProcessTask after the outer Finally runs.
            For Each fileName As String In Directory.GetFiles(FilePath, FileMask)
                If Not String.IsNullOrEmpty(fileName) Then
                    ' Starts True and is cleared on every failure path, so the Finally can choose
                    ' the archive folder.
                    Dim validFile As Boolean = True
                    Try
                        ' Created fresh for each file, so entries never carry over between
                        ' reports.
                        Dim keyData As New List(Of KeyDetail)
                        Dim storeNumber As String = String.Empty
                        ' Keeps MinValue if the file has no Date/Time header line; the rows then
                        ' carry a PollDate such as 01-Jan-0001 00:00:00.
                        Dim transactionDate As DateTime = DateTime.MinValue
                        ' When ParseFileData returns False, nothing is sent and the file
                        ' is archived under Error.
                        Dim entityId As Int64 = 0
                        'Parse the file
                        If ParseFileData(fileName, keyData, storeNumber, transactionDate) Then
                            ' Runs only after a successful parse; storeNumber holds the last Store
                            ' Number header line, or is empty if the file had none.
                            entityId = Mx.Services.EntityService.GetEntityIDByStoreNumber(storeNumber)
                            ' Zero or a negative id means the store is unknown, so nothing is
                            ' sent.
                            If entityId <= 0 Then
                                validFile = False
                                ' Continue For still runs the Finally below, so the file is
                                ' archived under Error before the next one starts.
                                Continue For
                            End If
                            'Send to the queue
                            AddMessage(keyData, entityId, transactionDate)
                        Else
                            validFile = False
                        End If

                    Catch ex As Exception
                        ' Any exception from the entity lookup, AddMessage or the queue send is
                        ' swallowed here and only changes the archive folder.
                        validFile = False
                    Finally
                        ' Runs for every file whatever the outcome, passing it to
                        ' ManageFiles.ArchiveFile with Year folders under Archive or Error in
                        ' FilePath. When FilePath is absolute, fileName is already rooted and
                        ' Path.Combine returns it unchanged. IIf returns Object, so ToString is
                        ' needed under Option Strict.
                        ManageFiles.ArchiveFile(Path.Combine(FilePath, fileName), ManageFiles.ArchiveFolderStyle.Year, ManageFiles.ArchiveFileNameStyle.FullFileName, Path.Combine(FilePath, IIf(validFile, "Archive", "Error").ToString))
                    End Try
                End If
            Next
        Finally
            ' Skipped when the status is already Err, so completion never overwrites an error
            ' status.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Header lines before the first separator supply the store number and date; every line after
    ''' the separator is read as a fixed-width key line. Returns False only when opening, reading or
    ''' the date parse throws. Unknown or malformed key lines are dropped without failing the file.
    ''' keyData is filled in place.
    ''' </summary>
    Private Function ParseFileData(ByVal fileName As String, ByVal keyData As List(Of KeyDetail), ByRef storeNumber As String, ByRef transactionDate As DateTime) As Boolean
        Dim fileStream As FileStream
        Dim reader As StreamReader = Nothing
        Dim returnValue As Boolean = True
        ' Becomes True at the first separator and never resets, so later separators are skipped
        ' and any header text after it is ignored.
        Dim firstReport As Boolean = False
        Try
            fileStream = File.OpenRead(fileName)
            reader = New StreamReader(fileStream)

            Dim line As String = reader.ReadLine()
            ' Reading stops at end of file. Empty lines are skipped.
            While line IsNot Nothing
                ' Whitespace-only lines pass this check and are trimmed to empty. Before the
                ' separator they match nothing; after it, Substring(0, 15) throws and the inner
                ' Catch drops them.
                If Not String.IsNullOrEmpty(line) Then
                    ' Trimming both ends shifts the fixed columns below to start at the first
                    ' non-blank character. It also removes trailing padding, which sets the line
                    ' lengths tested below.
                    line = line.Trim()

                    ' A run of 40 dashes or 40 equals signs anywhere in the line counts as a
                    ' separator.
                    If line.Trim().IndexOf("----------------------------------------") >= 0 OrElse _
                        line.Trim().IndexOf("========================================") >= 0 Then

                        firstReport = True
                        ' The next line is read here because Continue While skips the read at the
                        ' bottom of the loop.
                        line = reader.ReadLine()
                        Continue While
                    End If
                    If Not firstReport Then
                        'Store number in the 2nd line
                        If line.IndexOf("Store Number: ") >= 0 Then
                            ' Keeps everything but the label, so a later Store Number line
                            ' overwrites an earlier one.
                            storeNumber = line.Replace("Store Number: ", "").Trim()
                        ElseIf line.IndexOf("Date: ") >= 0 AndAlso line.IndexOf("Time: ") >= 0 Then
                            'Read the Information date and time: Date: 13/2/2012    Time: 10:2:32
                            Dim dateText As String = line.Replace("Date: ", "").Replace("Time: ", "").Trim()
                            ' The report's dates are day first, so they are read as en-AU
                            ' whatever the machine settings. After the labels are removed, the
                            ' example becomes "13/2/2012    10:2:32". A parse failure ends the
                            ' whole read with False.
                            transactionDate = Date.Parse(dateText, Globalization.CultureInfo.GetCultureInfo("en-AU"))
                        End If
                    Else
                        Try
                            ' Fixed columns are 0 to 14 for the key, 15 to 23 for the quantity and
                            ' 24 to 34 for the amount. A line shorter than 15 characters throws
                            ' here and is dropped.
                            Dim KeyItem As String = line.Substring(0, 15).Trim()
                            Dim KeyItem_Quantity As String = String.Empty
                            ' Lengths 16 to 23 make this 9-character read run past the end and
                            ' throw, so only a line of exactly 15 characters or of at least 24
                            ' gets past here.
                            If line.Length > 15 Then
                                KeyItem_Quantity = line.Substring(15, 9).Trim()
                            End If
                            Dim viewAmount As String = "0.00"
                            ' Likewise, lengths 25 to 34 throw on the 11-character read. Example:
                            ' GROSS TL padded to 15 characters, then 7 spaces and 12, then 4
                            ' spaces and 1234.56, gives 35 characters: key GROSS TL, quantity 12,
                            ' amount 1234.56. A 15- or 24-character line keeps the default amount
                            ' 0.00.
                            If line.Length > 24 Then
                                viewAmount = line.Substring(24, 11).Trim()
                            End If

                            'Validate the amount and existence of the key
                            If Not String.IsNullOrEmpty(KeyItem) AndAlso IsNumeric(viewAmount) AndAlso _
                                fileKeys.ContainsKey(KeyItem) Then

                                ' A copy of the entry in fileKeys, so a key repeated in one
                                ' file adds one row per line, each with its own values.
                                Dim objKey As KeyDetail = fileKeys(KeyItem).Copy()
                                ' Only the amount is checked before use. A non-numeric quantity
                                ' makes CDec throw and the whole line is dropped, and a key must
                                ' match a fileKeys entry exactly, case included, or the line is
                                ' skipped.
                                objKey.Amount = CDec(viewAmount)
                                If Not String.IsNullOrEmpty(KeyItem_Quantity) Then
                                    objKey.Quantity = CDec(KeyItem_Quantity)
                                Else
                                    ' A blank quantity column is stored as zero.
                                    objKey.Quantity = 0
                                End If
                                'Add the key information into the list
                                If objKey.RecordType = RecordType.H.ToString Then
                                    ' GROSS TL is the only key mapped to H, so its rows go to the
                                    ' front. Several H lines end up in reverse file order ahead of
                                    ' all other entries, which keep file order.
                                    keyData.Insert(0, objKey)
                                Else
                                    ' Entries with InUse False or no record type are still kept
                                    ' here; AddMessage filters them out.
                                    keyData.Add(objKey)
                                End If
                            End If
                        Catch ex As Exception
                            'Do nothing, the line does not contain valid information
                        End Try

                    End If
                End If
                line = reader.ReadLine()
            End While
        Catch ex As Exception
            ' Ends reading on any open or read failure, or on a date that will not parse. Values
            ' gathered before the failure stay in keyData and the ByRef arguments, but ProcessTask
            ' does not use them when the result is False.
            returnValue = False
        Finally
            ' Closing the reader also closes the FileStream under it. If OpenRead failed, reader
            ' is still Nothing and there is nothing to close.
            If reader IsNot Nothing Then reader.Close()
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Maps one report key to its record type and subtype, and holds the amount and count of
    ''' one line.
    ''' </summary>
    Private Class KeyDetail
        ''' <summary>
        ''' Kept so Item can return the key's description text.
        ''' </summary>
        Private _pattern As KeyElement
        Private _recordType As RecordType
        Private _recordSubType As RecordSubType
        ''' <summary>
        ''' When True, Item returns the key's description, which AddMessage writes to PLUCode.
        ''' Payment, discount, coupon and gift certificate keys set it.
        ''' </summary>
        Private _usePatternAsItem As Boolean
        ''' <summary>
        ''' Entries set to False are parsed like any other but never become rows.
        ''' </summary>
        Private _inUse As Boolean
        ''' <summary>
        ''' Amount and quantity are set only on per-line copies, so the template entries in fileKeys
        ''' keep zero.
        ''' </summary>
        Private _amount As Decimal
        Private _quantity As Decimal

        Public Sub New(ByVal pattern As KeyElement _
                        , ByVal recordType As RecordType _
                        , ByVal recordSubType As RecordSubType _
                        , Optional ByVal usePatternAsItem As Boolean = False _
                        , Optional ByVal inUse As Boolean = True)
            _pattern = pattern
            _recordType = recordType
            _recordSubType = recordSubType
            _usePatternAsItem = usePatternAsItem
            _inUse = inUse
        End Sub

        ''' <summary>
        ''' MemberwiseClone is enough because every field is an enum, Boolean or Decimal, so the
        ''' copy shares nothing with its template.
        ''' </summary>
        Public Function Copy() As KeyDetail
            Return DirectCast(MemberwiseClone(), KeyDetail)
        End Function

        Public ReadOnly Property InUse() As Boolean
            Get
                Return _inUse
            End Get
        End Property

        ''' <summary>
        ''' For example, a Visa entry returns VISA, while GST, with usePatternAsItem False, returns
        ''' an empty string.
        ''' </summary>
        Public ReadOnly Property Item() As String
            Get
                If _usePatternAsItem Then
                    Return EnumUtils(Of KeyElement).GetDescription(_pattern)
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        ''' <summary>
        ''' Returns the enum name, such as H or F, which ParseFileData compares against and
        ''' AddMessage writes. Returns an empty string for RecordType.Nothing.
        ''' </summary>
        Public ReadOnly Property RecordType() As String
            Get
                If _recordType = _recordType.Nothing Then
                    Return String.Empty
                Else
                    Return _recordType.ToString
                End If
            End Get
        End Property

        Public ReadOnly Property RecordSubType() As String
            Get
                If _recordSubType = _recordSubType.Nothing Then
                    Return String.Empty
                Else
                    Return _recordSubType.ToString
                End If
            End Get
        End Property

        Public Property Quantity() As Decimal
            Get
                Return _quantity
            End Get
            Set(ByVal value As Decimal)
                _quantity = value
            End Set
        End Property

        Public Property Amount() As Decimal
            Get
                Return _amount
            End Get
            Set(ByVal value As Decimal)
                _amount = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Each description is the exact key text expected in the first 15 columns of a trimmed report
    ''' line. It serves as the dictionary key in fileKeys and as the PLUCode text for entries that
    ''' use it. A description longer than 15 characters could never match.
    ''' </summary>
    Private Enum KeyElement
        <EnumDescription("GROSS TL")> GrossTotal
        <EnumDescription("F WASTE")> Waste
        <EnumDescription("M/M DISC")> MMDisc
        <EnumDescription("COUPONS")> Coupons
        <EnumDescription("CHARITY")> Charity
        <EnumDescription("EMP FOOD")> EmpFood
        <EnumDescription("EMP CLTB")> EmpCltb
        <EnumDescription("MGR DISC")> MgrDisc
        <EnumDescription("10% DISC")> Disc10Percent
        <EnumDescription("OPN DISC")> OpenDisc
        <EnumDescription("DISC TTL")> DiscTotal
        <EnumDescription("DISC NUM")> DiscNum
        <EnumDescription("ROUNDING")> Rounding
        <EnumDescription("NET SALE")> NetSale
        <EnumDescription("TXBL IN")> TaxableIn
        <EnumDescription("GST IN")> GSTIn
        <EnumDescription("TXBL OUT")> TaxableOut
        <EnumDescription("GST OUT")> GSTOut
        <EnumDescription("TAXABLE")> Taxable
        <EnumDescription("GST")> GST
        <EnumDescription("NON-TAX")> NonTax
        <EnumDescription("GIFT CRT")> GiftCertificate
        <EnumDescription("GIFT RDM")> GiftRedeemed
        <EnumDescription("PAID OUT")> PaidOut
        <EnumDescription("PAID IN")> PaidIn
        <EnumDescription("MASTER C")> MasterCard
        <EnumDescription("VISA")> Visa
        <EnumDescription("EFTPOS")> Eftpos
        <EnumDescription("BANK CD")> BankCard
        <EnumDescription("CORPSALE")> Corpsale
        <EnumDescription("CRED NUM")> CreditNum
        <EnumDescription("CRED TL")> CreditTotal
        <EnumDescription("CASH TD")> CashTotal
        <EnumDescription("CHEK DWR")> CheckDrawer
        <EnumDescription("CASH DWR")> CashDrawer
    End Enum

    Private Sub InitFileKeys()
        'Financial
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.GrossTotal), New KeyDetail(KeyElement.GrossTotal, RecordType.H, RecordSubType.Nothing, usePatternAsItem:=False, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Waste), New KeyDetail(KeyElement.Waste, RecordType.C, RecordSubType.Waste, usePatternAsItem:=False, inUse:=True))
        ' M/M DISC has a record type but is switched off, so its lines are parsed and then
        ' skipped.
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.MMDisc), New KeyDetail(KeyElement.MMDisc, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=False))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Coupons), New KeyDetail(KeyElement.Coupons, RecordType.F, RecordSubType.Coupons, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Charity), New KeyDetail(KeyElement.Charity, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.EmpFood), New KeyDetail(KeyElement.EmpFood, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.EmpCltb), New KeyDetail(KeyElement.EmpCltb, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.MgrDisc), New KeyDetail(KeyElement.MgrDisc, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Disc10Percent), New KeyDetail(KeyElement.Disc10Percent, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.OpenDisc), New KeyDetail(KeyElement.OpenDisc, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.DiscTotal), New KeyDetail(KeyElement.DiscTotal, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.DiscNum), New KeyDetail(KeyElement.DiscNum, RecordType.F, RecordSubType.Discount, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Rounding), New KeyDetail(KeyElement.Rounding, RecordType.F, RecordSubType.Rounding, usePatternAsItem:=False, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.NetSale), New KeyDetail(KeyElement.NetSale, RecordType.I, RecordSubType.Nothing, usePatternAsItem:=False, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.TaxableIn), New KeyDetail(KeyElement.TaxableIn, RecordType.Nothing, RecordSubType.Nothing, usePatternAsItem:=False, inUse:=False))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.GSTIn), New KeyDetail(KeyElement.GSTIn, RecordType.Nothing, RecordSubType.Nothing, usePatternAsItem:=False, inUse:=False))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.TaxableOut), New KeyDetail(KeyElement.TaxableOut, RecordType.Nothing, RecordSubType.Nothing, usePatternAsItem:=False, inUse:=False))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.GSTOut), New KeyDetail(KeyElement.GSTOut, RecordType.Nothing, RecordSubType.Nothing, usePatternAsItem:=False, inUse:=False))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Taxable), New KeyDetail(KeyElement.Taxable, RecordType.Nothing, RecordSubType.Nothing, usePatternAsItem:=False, inUse:=False))
        ' Of the tax keys, only GST produces a row, as an F Tax record; the taxable and GST in/out
        ' totals are ignored.
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.GST), New KeyDetail(KeyElement.GST, RecordType.F, RecordSubType.Tax, usePatternAsItem:=False, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.NonTax), New KeyDetail(KeyElement.NonTax, RecordType.Nothing, RecordSubType.Nothing, usePatternAsItem:=False, inUse:=False))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.GiftCertificate), New KeyDetail(KeyElement.GiftCertificate, RecordType.F, RecordSubType.GiftCertificate, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.GiftRedeemed), New KeyDetail(KeyElement.GiftRedeemed, RecordType.F, RecordSubType.GiftCertificate, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.PaidOut), New KeyDetail(KeyElement.PaidOut, RecordType.F, RecordSubType.PaidOut, usePatternAsItem:=False, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.PaidIn), New KeyDetail(KeyElement.PaidIn, RecordType.F, RecordSubType.PaidIn, usePatternAsItem:=False, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.MasterCard), New KeyDetail(KeyElement.MasterCard, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Visa), New KeyDetail(KeyElement.Visa, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Eftpos), New KeyDetail(KeyElement.Eftpos, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.BankCard), New KeyDetail(KeyElement.BankCard, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.Corpsale), New KeyDetail(KeyElement.Corpsale, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.CreditNum), New KeyDetail(KeyElement.CreditNum, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.CreditTotal), New KeyDetail(KeyElement.CreditTotal, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.CashTotal), New KeyDetail(KeyElement.CashTotal, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.CheckDrawer), New KeyDetail(KeyElement.CheckDrawer, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
        fileKeys.Add(EnumUtils(Of KeyElement).GetDescription(KeyElement.CashDrawer), New KeyDetail(KeyElement.CashDrawer, RecordType.F, RecordSubType.Payment, usePatternAsItem:=True, inUse:=True))
    End Sub

    ''' <summary>
    ''' Builds one DataSet holding a single 14-column table, with one row for each in-use entry that
    ''' has a record type, and sends it as one queue message. With no such entries the table is
    ''' empty but is still sent.
    ''' </summary>
    Private Function AddMessage(ByVal keyData As List(Of KeyDetail), ByVal entityId As Int64, ByVal transactionDate As DateTime) As Boolean
        Dim ds As New DataSet
        Dim salesTable As New DataTable

        Dim Column As DataColumn
        Dim Row As DataRow

        'Add RecordTypeColumn
        Column = New DataColumn
        ' Column types are resolved by name through System.Type.GetType. AllowDBNull False marks
        ' the columns every added row must fill.
        Column.DataType = System.Type.GetType("System.String")
        Column.ColumnName = "RecordType"
        Column.AllowDBNull = False
        salesTable.Columns.Add(Column)

        'Add RecordSubType column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.String")
        Column.ColumnName = "RecordSubType"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add EntityIdColumn
        Column = New DataColumn
        ' EntityId is Int32, so the Int64 id is converted on assignment. An id outside the Int32
        ' range throws, and ProcessTask then files the report under Error.
        Column.DataType = System.Type.GetType("System.Int32")
        Column.ColumnName = "EntityId"
        Column.AllowDBNull = False
        salesTable.Columns.Add(Column)

        'Add PollDate column
        Column = New DataColumn
        ' PollDate holds text in the format set below, not a DateTime value.
        Column.DataType = System.Type.GetType("System.String")
        Column.ColumnName = "PollDate"
        Column.AllowDBNull = False
        salesTable.Columns.Add(Column)

        'Add Amount column
        Column = New DataColumn
        ' Decimal amounts and counts are converted to Double when stored.
        Column.DataType = System.Type.GetType("System.Double")
        Column.ColumnName = "PollAmount"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add Quantity column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.Double")
        Column.ColumnName = "PollCount"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add TransactionId column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.Int32")
        Column.ColumnName = "TransactionId"
        Column.AllowDBNull = False
        salesTable.Columns.Add(Column)

        'Add ClerkId column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.Int32")
        Column.ColumnName = "ClerkId"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add ClerkName column
        Column = New DataColumn
        ' ClerkName and SequenceNo are never set, so they stay DBNull in every row.
        Column.DataType = System.Type.GetType("System.String")
        Column.ColumnName = "ClerkName"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add RegisterId column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.Int32")
        Column.ColumnName = "RegisterId"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add PLUCodeId column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.Int64")
        Column.ColumnName = "PLUCodeId"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add PLUCode column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.String")
        Column.ColumnName = "PLUCode"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add SequenceNo column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.Int32")
        Column.ColumnName = "SequenceNo"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add Flag column
        Column = New DataColumn
        Column.DataType = System.Type.GetType("System.Int32")
        Column.ColumnName = "Flag"
        Column.AllowDBNull = True
        salesTable.Columns.Add(Column)

        'Add the rows
        For Each key As KeyDetail In keyData
            'Create a new row
            Row = salesTable.NewRow
            With key
                ' A row is created for every entry but only added to the table when it passes this
                ' test; rejected rows are never attached.
                If (.InUse) AndAlso .RecordType <> String.Empty Then

                    'Set columns values for the row
                    Row.Item("RecordType") = .RecordType
                    ' The name RecordsubType still finds the RecordSubType column, because
                    ' DataTable column lookup falls back to a case-insensitive match. An empty
                    ' subtype is stored as an empty string, not DBNull.
                    Row.Item("RecordsubType") = .RecordSubType
                    Row.Item("EntityId") = entityId
                    ' Every row gets TransactionId 1, and ClerkId, RegisterId, PLUCodeId and Flag
                    ' get 0.
                    Row.Item("TransactionId") = 1
                    ' Every row gets the same report date. Under an English culture, 13/2/2012
                    ' 10:2:32 becomes 13-Feb-2012 10:02:32, and the month abbreviation follows the
                    ' current culture.
                    Row.Item("PollDate") = transactionDate.ToString("dd-MMM-yyyy HH:mm:ss")
                    Row.Item("PollAmount") = .Amount
                    Row.Item("PollCount") = .Quantity
                    Row.Item("ClerkId") = 0
                    Row.Item("RegisterId") = 0
                    Row.Item("PLUCodeId") = 0

                    ' Description text such as VISA for keys that use it, otherwise an empty
                    ' string.
                    Row.Item("PLUCode") = .Item
                    Row.Item("Flag") = 0
                    salesTable.Rows.Add(Row)

                End If
            End With
        Next
        ds.Tables.Add(salesTable)

        'Add the message to the queue
        If salesQueue Is Nothing Then
            ' Built once, on the first send, from MessageQueueNumber at that moment, then reused
            ' for every later file handled by this instance.
            salesQueue = New Mx.MessageQueuing.Queues.MxMessageQueue(Of Mx.Services.BaseSystem.Queues.mxPolledData_Message)(Mx.MessageQueuing.Queues.MxQueueType.SqlQueue, MessageQueueNumber)
        End If
        ' The message carries the data set, the register type, _posId and the queue's own
        ' database; the second argument labels the send.
        salesQueue.Send(New Mx.Services.BaseSystem.Queues.mxPolledData_Message(ds, _posType, _posId, salesQueue.Database), "AutoGenerated")

    End Function

#End Region

#Region " Members "

    ' As we can not manage several instances of a transmission queue (considering msg_get!), we will create an instance of it, to be shared.
    Private salesQueue As Mx.MessageQueuing.Queues.MxMessageQueue(Of Mx.Services.BaseSystem.Queues.mxPolledData_Message)

#End Region

End Class
