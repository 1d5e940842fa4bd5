' Scheduled task that picks up X12 order acknowledgement (.855) and price update (.832) files from
' a configured directory, turns them into HTML notifications, and archives each handled file.
' ProcessTask stores the directory path in a field that vendor lookup and archiving depend on.
' When files exist, it loads the two notification lists once, then passes each file's text to
' ParseAck or ParsePriceUpdate. Both parsers walk the text segment by segment with GetField and
' collect items into an OrderAckMessage or PriceChangeMessage. They send through
' AutoNotificationService only when the matching notification list was loaded, and price updates
' also write each positive new price for a found item back to the database.
Imports System.IO
Imports System.Net

Imports Brinofen.Configuration
Imports Brinofen.Services
Imports Brinofen.BusinessObjects

Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.RENVATECUtils
Imports RENVATEC.Generic.RENVATECGeneric
Imports RENVATEC.Generic.RENVATECMiscFunctions

''' <summary>
''' Relies on the base Task for SetTaskRunning, SetTaskCompleted and Status, which bracket each run
''' of ProcessTask.
''' </summary>
Public Class TaskSyscoOrderAck
    Inherits Task

    ''' <summary>
    ''' Only files with these two extensions are read and archived; anything else in the directory
    ''' is left where it is.
    ''' </summary>
    Private Const EXTENSION_ACK As String = ".855"
    Private Const EXTENSION_PRICE_UPDATE As String = ".832"
    ''' <summary>
    ''' X12 element separator and segment terminator as GetField expects them; text using other
    ''' separators yields wrong or empty elements.
    ''' </summary>
    Private Const DELIMITER_FIELD As String = "*"
    Private Const DELIMITER_RECORD As String = "~"
    ''' <summary>
    ''' Percentage limit used by CheckPriceChangeValid and printed in the over-threshold table
    ''' heading.
    ''' </summary>
    Private Const PRICE_CHANGE_THRESHHOLD As Double = 20.0

    ''' <summary>
    ''' Stay Nothing unless GetNotificationDetails finds at least one configured notice; the parsers
    ''' skip sending while they are Nothing.
    ''' </summary>
    Private _notificationDetailsAck As AutoNotificationList = Nothing
    Private _notificationDetailsPrice As AutoNotificationList = Nothing
    Private m_elecInterfacePath As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        ' Every exit passes through the Finally below, including the early Return when another
        ' instance is running.
        Try
            'if another instant of the same task is already runnning then exit (for what ever reason)
            If SetTaskRunning() = False Then Return

            ' Must be set before any parsing, because GetVendorDetails matches the vendor by this
            ' path and ArchiveFile builds the Archive folder under it.
            m_elecInterfacePath = MxAppSettings.SyscoAckDir

            ' get list of files available for processing 
            Dim files() As String = Directory.GetFiles(m_elecInterfacePath)

            ' Notification lists are loaded once per run, and only when the directory holds files,
            ' so an empty directory costs no service calls.
            If files.Length > 0 Then
                ' retrieve notification details
                GetNotificationDetails()
            End If

            ' examine each file in directory
            For Each filePath As String In files
                ' The extension picks the parser, e.g. 'x.855' goes to ParseAck and 'x.832' goes
                ' to ParsePriceUpdate.
                If Path.GetExtension(filePath) = EXTENSION_ACK OrElse Path.GetExtension(filePath) = EXTENSION_PRICE_UPDATE Then
                    ' read file content into string
                    Dim fileContentString As String = ReadFileIntoString(filePath)

                    ' if file is a order acknowledgement, parse order acknowledgement, send notifications, and archive file
                    If Not fileContentString = "" AndAlso Path.GetExtension(filePath) = EXTENSION_ACK Then
                        ' Parsers return nothing; their results leave only through notifications
                        ' and, for price updates, database writes.
                        ParseAck(fileContentString)
                    End If

                    ' if file is a price change, parse price updates, send notifications, and archive file
                    If Not fileContentString = "" AndAlso Path.GetExtension(filePath) = EXTENSION_PRICE_UPDATE Then
                        ParsePriceUpdate(fileContentString)
                    End If

                    ' Archiving also happens when the content came back empty, so an empty or
                    ' unreadable file is not parsed again on the next run if the move succeeds.
                    ArchiveFile(filePath)
                End If
            Next
        Finally
            ' An Err status skips SetTaskCompleted; with no Catch, an exception from the loop
            ' still propagates after this line runs.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub GetNotificationDetails()
        ' retrieve notification details (order acknowledgement)
        Dim notificationDetailList As AutoNotificationList = AutoNotificationService.GetByNoticeType(AutoNotification.AutoNotificationType.ORDER_TO_VENDOR_ACKNOWLEDGED, Nothing)
        ' An empty list leaves the field at Nothing, so no acknowledgement notice goes out for
        ' this run.
        If notificationDetailList.Count > 0 Then
            _notificationDetailsAck = notificationDetailList
        End If

        ' retrieve notification details (price update)
        notificationDetailList = AutoNotificationService.GetByNoticeType(AutoNotification.AutoNotificationType.PRICE_UPDATE_ACKNOWLEDGED_SYSCO, Nothing)
        ' Same rule for price-update notices; the two lists are independent, so one kind can be
        ' sent while the other is not.
        If notificationDetailList.Count > 0 Then
            _notificationDetailsPrice = notificationDetailList
        End If
    End Sub

    ' reads the contents of a file into one string
    Private Function ReadFileIntoString(ByVal path As String) As String
        ' Declared outside the Try so the Catch can close a reader that opened but then failed
        ' during ReadToEnd.
        Dim textReader As StreamReader = Nothing
        Try
            textReader = New StreamReader(path)
            Dim str As String = textReader.ReadToEnd()
            textReader.Close()
            Return str
        Catch e As Exception
            If Not textReader Is Nothing Then
                textReader.Close()
            End If
            ' Any read error is reported as an empty string, which ProcessTask treats as nothing
            ' to parse.
            Return ""
        End Try
    End Function

    ' archives a file
    Private Sub ArchiveFile(ByVal filePath As String)
        Dim interfaceDir As String = m_elecInterfacePath
        Try
            ' The move happens only when this helper reports True; otherwise the file stays in the
            ' interface directory and is seen again on the next run.
            If RENVATECUtils.ManageFiles.CheckDirectoryExistsOrElseCreate(interfaceDir, "Archive") Then
                ' Builds the target by putting 'Archive\' in front of the file name, e.g.
                ' ...\in\a.855 becomes ...\in\Archive\a.855.
                Dim newPath As String = Replace(filePath, Path.GetFileName(filePath), "Archive\" & Path.GetFileName(filePath))
                ' Removing an existing archived copy first keeps File.Move from failing on a
                ' duplicate name; File.Delete does nothing when the file is absent.
                File.Delete(newPath)
                File.Move(filePath, newPath)
            End If
        Catch e As Exception
            ' continue processing
        End Try
    End Sub

    ' aggregates and then sends price change messages
    Private Sub ParsePriceUpdate(ByVal update As String)
        ' instantiate a price change message
        Dim priceChangeMessage As New PriceChangeMessage()

        ' get vendor details
        Dim vendorId As String
        Dim vendorName As String
        ' With no matching vendor both values stay Nothing, which VB's string '=' treats as equal
        ' to "", so the message stays vendor-invalid and no price is written.
        GetVendorDetails(vendorId, vendorName)

        If Not vendorId = "" Then
            priceChangeMessage.SetVendorValid()
            priceChangeMessage.SetVendorName(vendorName)
        End If

        ' get interchange date
        Dim startPosn As Integer = update.IndexOf("ISA")
        ' Without an ISA segment nothing is parsed or sent for this file.
        If Not startPosn = -1 Then
            ' get routing code from interchange record
            Dim distroCode As String = GetDistributionCode(GetField(6, update, startPosn))
            If Not distroCode Is Nothing Then
                ' get interchange date and time from interchange record
                Dim interchangeDateStr As String = GetField(9, update, startPosn)
                ' ISA elements nine and ten hold the date and time strings that are checked and
                ' parsed below.
                Dim interchangeTimeStr As String = GetField(10, update, startPosn)

                ' format interchange date
                Dim interchangeDate As DateTime = DateTime.MinValue
                If interchangeDateStr.Length = 6 AndAlso interchangeTimeStr.Length = 4 Then
                    ' The date is read as YYMMDD with the century fixed to 20, and the time as
                    ' HHMM, with seconds set to 0. If either part has the wrong length or is no
                    ' date or time, MinValue is kept.
                    DateTime.TryParseExact("20" & interchangeDateStr & interchangeTimeStr, "yyyyMMddHHmm", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, interchangeDate)
                End If

                ' set interchange date
                priceChangeMessage.SetInterchangeDate(interchangeDate)

                ' get first item record
                startPosn = update.IndexOf("LIN", startPosn)
                ' Each item is read as a chain: LIN, then the next PID, then the next CTP, each
                ' search starting where the previous one stopped. If PID or CTP is missing, the
                ' loop ends, and the items already collected are still sent.
                While startPosn > -1
                    ' get item code
                    Dim itemCode As String = GetField(3, update, startPosn)

                    ' get item name
                    startPosn = update.IndexOf("PID", startPosn)
                    If startPosn = -1 Then
                        Exit While
                    End If
                    ' The fifth PID element becomes the item description; the item code came from
                    ' the third LIN element.
                    Dim itemName As String = GetField(5, update, startPosn)

                    ' get new price value 
                    startPosn = update.IndexOf("CTP", startPosn)
                    If startPosn = -1 Then
                        Exit While
                    End If
                    ' The third CTP element is the new price as text; CheckPriceChangeValid parses
                    ' it.
                    Dim newPriceStr As String = GetField(3, update, startPosn)

                    ' Filled through ByRef by CheckPriceChangeValid; each ends up 0 when its text
                    ' does not parse.
                    Dim oldPrice As Single
                    Dim newPrice As Single

                    ' get item details
                    Dim itemDetails As DataRow = GetItemDetails(vendorId, itemCode, distroCode)

                    ' This flag only marks whether the change stays inside the threshold; it is
                    ' reported in the message but does not decide the update below.
                    Dim priceChangeValid As Boolean = CheckPriceChangeValid(itemDetails, newPriceStr, oldPrice, newPrice)

                    ' update price of item if allowed
                    If (Not itemDetails Is Nothing) And (Not vendorId = "") And (newPrice > 0) Then
                        ' Written whenever the item was found, the vendor is known and the parsed
                        ' price is above zero, whatever the threshold result.
                        UpdateItemPrice(vendorId, itemDetails("ItemID"), distroCode, newPrice)
                    End If
                    ' add to message
                    priceChangeMessage.AddItem(itemCode, itemName, oldPrice, newPrice, priceChangeValid, Not itemDetails Is Nothing)

                    ' The next LIN is searched from the CTP position, so any segments between them
                    ' are skipped.
                    startPosn = update.IndexOf("LIN", startPosn)
                End While

                ' Without configured price-update notices, prices are still written but no
                ' notification is sent.
                If Not _notificationDetailsPrice Is Nothing Then
                    ' send notifications
                    NotifyEntitiesByRoutingCode(priceChangeMessage.GetMessage(), priceChangeMessage.GetTitle(), priceChangeMessage.GetSubjectWithStorePlaceholder(), distroCode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends one notification for each entity whose routing code matches, putting that entity's
    ''' name in place of {Store} in the subject. If the query fails, nothing is sent and
    ''' errorMessage is dropped.
    ''' </summary>
    Private Sub NotifyEntitiesByRoutingCode(ByVal message As String, ByVal title As String, ByVal subject As String, ByVal routingCode As String)
        Dim errorMessage As String = String.Empty
        ' get entities by routing code
        Dim entityListDS As DataSet
        If RENVATECGeneric_ListAll(RENVATECGeneric_BuildQueryString("qryRENVATECEntity_ListByRoutingCode", routingCode), "tbEntity", entityListDS, errorMessage, False) Then
            For Each entityRow As DataRow In entityListDS.Tables(0).Rows
                ' send out notifications
                Dim entityID As String = EvalNull(entityRow("EntityID"))
                ' The body is the same for every entity; only the subject differs.
                AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.PRICE_UPDATE_ACKNOWLEDGED_SYSCO, subject.Replace("{Store}", EvalNull(entityRow("Entity"))), message, 0, entityID)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Takes three characters starting at index 5, e.g. 'ABCDE123XY' gives '123'; anything under
    ''' eight characters yields Nothing, so the caller stops.
    ''' </summary>
    Private Function GetDistributionCode(ByVal syscoCode As String) As String
        If syscoCode.Length < 8 Then
            Return Nothing
        Else
            Return syscoCode.Substring(5, 3)
        End If
    End Function

    ''' <summary>
    ''' Looks up the vendor whose electronic interface path equals m_elecInterfacePath and copies
    ''' the first row's ID and name; with no match the ByRef arguments are left unchanged.
    ''' </summary>
    Private Sub GetVendorDetails(ByRef vendorID As String, ByRef vendorName As String)
        Dim vendorDS As DataSet
        Dim ErrorMessage As String = String.Empty

        If RENVATECGeneric_ListAll(RENVATECGeneric_BuildQueryString("qryRENVATECVendor_GetByElecInterfacePath", m_elecInterfacePath), "tbPath", vendorDS, ErrorMessage, False) Then
            If Not vendorDS Is Nothing AndAlso vendorDS.Tables.Count > 0 AndAlso vendorDS.Tables(0).Rows.Count > 0 Then
                vendorID = EvalNull(vendorDS.Tables(0).Rows(0)("VendorID"))
                vendorName = EvalNull(vendorDS.Tables(0).Rows(0)("VendorName"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first vendor item row matching vendor, vendor code and routing code, or Nothing
    ''' when the query fails or returns no rows; callers treat Nothing as an item that was not
    ''' found.
    ''' </summary>
    Private Function GetItemDetails(ByVal vendorID As String, ByVal vendorCode As String, ByVal routingCode As String) As DataRow
        Dim errorMessage As String = String.Empty
        ' get vendor item by vendor code and routing code
        Dim vendorItemListDS As DataSet
        If Not RENVATECGeneric_ListAll(RENVATECGeneric_BuildQueryString("qryRENVATECVendorEntityItem_GetByVendorIDVendorCodeStartsWith", vendorID, vendorCode, routingCode), "tbVendorItem", vendorItemListDS, errorMessage, False) Then
            Return Nothing
        End If

        If vendorItemListDS Is Nothing OrElse vendorItemListDS.Tables.Count = 0 OrElse vendorItemListDS.Tables(0).Rows.Count = 0 Then
            Return Nothing
        End If

        Return vendorItemListDS.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' Both prices come back through ByRef and default to 0 when parsing fails, including when
    ''' itemDetails is Nothing. The change is measured against the new price: old 10, new 9 gives
    ''' (10-9)/9*100 = 11.1, inside the limit, so True; old 10, new 8 gives 25, so False.
    ''' </summary>
    Private Function CheckPriceChangeValid(ByVal itemDetails As DataRow, ByVal price As String, ByRef oldPrice As Single, ByRef newPrice As Single) As Boolean
        Try
            oldPrice = Single.Parse(itemDetails("PurchasePrice"))
        Catch ex As Exception
            oldPrice = 0.0
        End Try

        Try
            newPrice = Single.Parse(price)
        Catch ex As Exception
            newPrice = 0.0
        End Try

        ' A zero new price returns False before it can be used as a divisor.
        If newPrice = 0 Then
            Return False
        End If

        Dim percentChange As Single = (oldPrice - newPrice) / newPrice * 100
        ' Both bounds are strict, so a change of exactly plus or minus 20 percent counts as
        ' invalid.
        If percentChange < PRICE_CHANGE_THRESHHOLD AndAlso percentChange > -PRICE_CHANGE_THRESHHOLD Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The outcome and error text of the update are not inspected by the caller.
    ''' </summary>
    Private Sub UpdateItemPrice(ByVal vendorID As String, ByVal itemID As String, ByVal routingCode As String, ByVal price As Single)
        Dim errMsg As String
        'Execute the update statement
        RENVATECGeneric_Execute(RENVATECGeneric_BuildQueryString("qryRENVATECVendorEntityItem_UpdatePriceByVendorIDItemIDRoutingCode", vendorID, itemID, routingCode, price), errMsg)
    End Sub

    ''' <summary>
    ''' Builds one OrderAckMessage from .855 text: ISA gives the date, BAK gives the order number
    ''' and overall status, and each PO1 item is then followed to its PID and ACK segments. Only the
    ''' first BAK is read, so each file yields at most one notification.
    ''' </summary>
    Private Sub ParseAck(ByVal ack As String)
        Dim ackMessage As New OrderAckMessage()

        ' get interchange date
        Dim startPosn As Integer = ack.IndexOf("ISA")
        If Not startPosn = -1 Then
            Dim interchangeDateStr As String = GetField(9, ack, startPosn)
            Dim interchangeTimeStr As String = GetField(10, ack, startPosn)

            ' format interchange date
            Dim interchangeDate As DateTime = DateTime.MinValue
            If interchangeDateStr.Length = 6 AndAlso interchangeTimeStr.Length = 4 Then
                ' Same YYMMDD plus HHMM parse as in ParsePriceUpdate; MinValue marks an unknown
                ' date, and GetMessage then leaves the date out.
                DateTime.TryParseExact("20" & interchangeDateStr & interchangeTimeStr, "yyyyMMddHHmm", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, interchangeDate)
            End If

            ' set interchange date
            ackMessage.SetInterchangeDate(interchangeDate)

            ' get order number
            startPosn = ack.IndexOf("BAK")
            ' BAK is searched from the start of the text, not from the ISA position.
            If Not startPosn = -1 Then
                ' get order number and set 
                Dim orderNumber As String = GetField(3, ack, startPosn)
                ackMessage.SetOrderNumber(orderNumber)

                ' always prepend the overall status with "Order is ..."
                Dim statusOverall As String = GetField(2, ack, startPosn)
                ' The second BAK element decides the wording. AC and AH map to words, and every
                ' other code, including an empty element, becomes 'rejected'. The result follows
                ' 'Order #n' in the subject.
                Select Case statusOverall
                    Case "AC"
                        statusOverall = "accepted"
                    Case "AH"
                        statusOverall = "put on hold"
                    Case Else
                        statusOverall = "rejected"
                End Select

                ' set overall status
                ackMessage.SetOverallStatus(statusOverall)

                ' get first item record
                startPosn = ack.IndexOf("PO1", startPosn)
                ' Per item, quantity and price are PO1 elements two and four. The next PID gives
                ' the name, and the next ACK gives the status code (element one) and the item code
                ' (element ten). A missing PID or ACK ends the loop.
                While startPosn > -1
                    ' get item quantity
                    Dim itemQty As String = GetField(2, ack, startPosn)

                    ' get item price
                    Dim itemPrice As String = GetField(4, ack, startPosn)

                    ' get item name
                    startPosn = ack.IndexOf("PID", startPosn)
                    If startPosn = -1 Then
                        Exit While
                    End If
                    Dim itemName As String = GetField(5, ack, startPosn)

                    ' get item status code 
                    startPosn = ack.IndexOf("ACK", startPosn)
                    If startPosn = -1 Then
                        Exit While
                    End If
                    Dim itemStatus As String = GetField(1, ack, startPosn)

                    ' get item code
                    Dim itemCode As String = GetField(10, ack, startPosn)

                    ' determine type of status (sent to buyer with some visual type of clue
                    Dim itemStatusType As ItemStatus
                    ' Groups the detailed codes into three kinds stored with the item; codes such
                    ' as IB, IR or BP that are not listed fall to ERROR.
                    Select Case itemStatus
                        Case "AC", "AR", "IA"
                            itemStatusType = TaskSyscoOrderAck.ItemStatus.ACCEPT
                        Case "IQ", "IS", "SP"
                            itemStatusType = TaskSyscoOrderAck.ItemStatus.CHANGE
                        Case Else
                            itemStatusType = TaskSyscoOrderAck.ItemStatus.ERROR
                    End Select

                    ' add to message
                    ackMessage.AddItem(itemCode, itemName, itemQty, itemPrice, TranslateItemStatus(itemStatus), itemStatusType)

                    ' The next PO1 is searched from the ACK position.
                    startPosn = ack.IndexOf("PO1", startPosn)
                End While

                ' Sent once per file to the entity that placed the order; when the order lookup
                ' finds nothing, entityID and storeName are both empty.
                If Not _notificationDetailsAck Is Nothing Then
                    Dim entityID As String = ""
                    Dim storeName As String = ""

                    ' get message recipients
                    GetEntityDetailsByOrder(entityID, storeName, orderNumber)

                    ' send out notifications
                    AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.ORDER_TO_VENDOR_ACKNOWLEDGED, ackMessage.GetSubject(storeName), ackMessage.GetMessage(storeName), 0, entityID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' For 'BAK*00*AC*12345~' read from index 0 with fieldNum 2, the separators at 3 and 6 are
    ''' skipped. The element starts at 7 and ends before the next '*' at 9, giving 'AC'.
    ''' </summary>
    Private Function GetField(ByVal fieldNum As Integer, ByVal ack As String, ByVal start As Integer) As String
        Dim startPosn As Integer = start
        Dim delimPosn As Integer
        ' Used to tell when a found '*' already belongs to a later segment.
        Dim segmentEnd As Integer = ack.IndexOf(DELIMITER_RECORD, start)
        ' This skips fieldNum field delimiters, counting from start. With fieldNum 0 it
        ' returns the segment tag itself. A field past the end of the segment is "".
        While fieldNum >= 1
            startPosn = ack.IndexOf(DELIMITER_FIELD, startPosn)
            If startPosn = -1 OrElse (segmentEnd > -1 AndAlso startPosn > segmentEnd) Then Return ""
            startPosn = startPosn + 1
            fieldNum -= 1
        End While
        ' Math.Min picks whichever delimiter comes first, so the last element of a segment is cut
        ' at the '~'.
        delimPosn = Math.Min(ack.IndexOf(DELIMITER_FIELD, startPosn), ack.IndexOf(DELIMITER_RECORD, startPosn)) - 1
        Return ack.Substring(startPosn, delimPosn - startPosn + 1)
    End Function

    ''' <summary>
    ''' Turns an ACK status code into the phrase shown after 'Items ' in the message headers, e.g.
    ''' 'IB' gives 'Items backordered:'; unlisted codes read 'Items with unknown status:'.
    ''' </summary>
    Private Function TranslateItemStatus(ByVal status As String) As String
        Select Case status
            Case "AC" : Return "accepted and shipped"
            Case "AR" : Return "accepted and released for shipment"
            Case "BP" : Return "accepted - partial shipment, balance backordered"
            Case "DR" : Return "accepted - date rescheduled"
            Case "IA" : Return "accepted"
            Case "IB" : Return "backordered"
            Case "IC" : Return "accepted - changes made"
            Case "ID" : Return "deleted"
            Case "IE" : Return "accepted, price pending"
            Case "IF" : Return "on hold, incomplete description"
            Case "IH" : Return "on hold"
            Case "IP" : Return "accepted - price changed"
            Case "IQ" : Return "accepted - quantity changed"
            Case "IR" : Return "rejected"
            Case "IS" : Return "accepted - substitution made"
            Case "IW" : Return "on hold - waiver required"
            Case "SP" : Return "accepted - schedule date pending"
        End Select
        Return "with unknown status"
    End Function

    ''' <summary>
    ''' Finds the order by transaction number, takes the first row's EntityID, then looks up the
    ''' entity's name. A failed or empty order query clears both values, while any error loading the
    ''' entity clears only the name.
    ''' </summary>
    Private Sub GetEntityDetailsByOrder(ByRef entityID As String, ByRef storeName As String, ByVal iTransactionNum As String)
        Dim errorMessage As String = String.Empty
        Dim entityDS As DataSet

        If Not RENVATECGeneric_ListAll(RENVATECGeneric_BuildQueryString("qryRENVATECTransactionSupplyOrder_ListAllByiTransaction_num", iTransactionNum), "tbAutoNotification", entityDS, errorMessage, False) OrElse _
           Not ServicesUtility.DataSetHasRows(entityDS) Then
            entityID = ""
            storeName = ""
            Return
        End If

        entityID = EvalNull(entityDS.Tables(0).Rows(0)("EntityID"))

        Try
            Dim row As DataRow = EntityService.GetByEntityID_Row(entityID)
            storeName = EvalNull(row("Entity"))
        Catch ex As Exception
            storeName = ""
        End Try
    End Sub

    ''' <summary>
    ''' Coarse class of an item's acknowledgement status, set in ParseAck; GetMessage groups items
    ''' by the status text, not by this value.
    ''' </summary>
    Public Enum ItemStatus
        ACCEPT
        CHANGE
        [ERROR]
    End Enum

    ''' <summary>
    ''' Collects an acknowledgement's header values and items so the subject and HTML body can be
    ''' produced once parsing is finished.
    ''' </summary>
    Public Class OrderAckMessage
        Private m_statusOverall As String
        Private m_statusDetail As String
        Private m_orderNumber As String
        ''' <summary>
        ''' MinValue means no usable interchange date; GetMessage then omits the 'As of' text.
        ''' </summary>
        Private m_date As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Holds OrderItem objects in the order ParseAck added them.
        ''' </summary>
        Private m_items As New ArrayList()

        Public Sub SetInterchangeDate(ByVal interchangeDate As DateTime)
            m_date = interchangeDate
        End Sub

        Public Sub SetOrderNumber(ByVal orderNumber As String)
            m_orderNumber = orderNumber
        End Sub

        Public Sub SetOverallStatus(ByVal status As String)
            m_statusOverall = status
        End Sub

        Public Sub AddItem(ByVal code As String, ByVal desc As String, ByVal qty As String, ByVal price As String, ByVal status As String, ByVal statusType As ItemStatus)
            m_items.Add(New OrderItem(code, desc, qty, price, status, statusType))
        End Sub

        Public Function GetTitle() As String
            Return "Electronic Order Acknowledged"
        End Function

        ''' <summary>
        ''' E.g. store 'Main', order '123' and status 'accepted' give 'Main: Order #123 accepted'.
        ''' </summary>
        Public Function GetSubject(ByVal storeName As String) As String
            Return String.Format("{0}: Order #{1} {2}", storeName, m_orderNumber, m_statusOverall)
        End Function

        ''' <summary>
        ''' Builds an HTML table with a heading, an optional placement line from a second order
        ''' lookup, the items grouped by status text, and the totals.
        ''' </summary>
        Public Function GetMessage(ByVal storeName As String) As String
            ' set common message details
            Dim qty As Integer
            Dim totalNumOfItems As Integer

            Dim message As String = ""
            message &= "<table>"

            ' set date of update
            message &= "<tr><td colspan=""4"" align=""left"">Order #" & WebUtility.HtmlEncode(m_orderNumber) & " has been acknowledged and " & WebUtility.HtmlEncode(m_statusOverall)
            If Not m_date = DateTime.MinValue Then
                message &= " (As of " & Format(m_date, "dd-MMM-yyyy HH:mm") & ")"
            End If
            message &= "</td></tr>"

            ' add buffer
            message &= "<tr><td colspan=""4"" height=""10px""></td></tr>"

            ' retrieve order placement details by iTransaction_num
            Dim errorMessage As String = String.Empty
            Dim entityDS As DataSet

            ' Repeats the order query made by GetEntityDetailsByOrder to get the entry date; if it
            ' fails or returns no rows, the placement line is left out.
            If RENVATECGeneric_ListAll(RENVATECGeneric_BuildQueryString("qryRENVATECTransactionSupplyOrder_ListAllByiTransaction_num", m_orderNumber), "tbTransactionSupplyOrder", entityDS, errorMessage, False) AndAlso _
               ServicesUtility.DataSetHasRows(entityDS) Then

                ' set previous order placement information
                message &= "<tr><td colspan=""4"" align=""left"">This order was placed by " & WebUtility.HtmlEncode(storeName)
                ' The entry date is printed only when the column holds a value.
                If Not entityDS.Tables(0).Rows(0)("iEntry_dt") Is System.DBNull.Value Then
                    message &= " on " & Format(entityDS.Tables(0).Rows(0)("iEntry_dt"), "dd-MMM-yyyy HH:mm")
                End If
                message &= "</td></tr>"

                ' add buffer
                message &= "<tr><td colspan=""4"" height=""10px""></td></tr>"
            End If

            ' set item statuses etc.
            Dim itemStatusesProcessed As New ArrayList()
            ' Groups follow the order in which each status first appears. For statuses A, B, A,
            ' group A holds items 1 and 3, then group B holds item 2, and the third item starts no
            ' new group because A is already listed.
            For Each item As OrderItem In m_items
                If Not itemStatusesProcessed.Contains(item.status) Then
                    ' add item status header 
                    message &= "<tr><th colspan=""4"" align=""left"" style=""border-bottom:1px solid black"">Items " & item.status & ":</th></tr>"
                    For Each tempItem As OrderItem In m_items
                        If tempItem.status = item.status Then
                            ' add row
                            message &= "<tr>"
                            ' add cell contents
                            message &= "<td style=""PADDING-RIGHT:10px"">" & WebUtility.HtmlEncode(tempItem.code) & "</td><td style=""PADDING-RIGHT:10px"">" & WebUtility.HtmlEncode(tempItem.desc) & "</td>" & _
                                       "<td style=""PADDING-RIGHT:10px"">" & WebUtility.HtmlEncode(tempItem.qty) & "</td><td align=""right"">$" & WebUtility.HtmlEncode(tempItem.price) & "</td>"
                            ' close row
                            message &= "</tr>"

                            ' increment quantity (if number)
                            qty = 0
                            ' A quantity that is not a whole number, such as '2.5' or '', adds 0
                            ' to the total.
                            Integer.TryParse(tempItem.qty, qty)

                            ' increment overall quantity
                            totalNumOfItems += qty
                        End If
                    Next
                    ' add row buffer
                    message &= "<tr><td colspan=""4"" height=""10px""></td></tr>"

                    ' mark as processesd
                    itemStatusesProcessed.Add(item.status)
                End If
            Next

            ' add total number of items and quantity
            message &= "<tr><td colspan=""4"" height=""10px"">Total number of items: " & m_items.Count & "</td></tr>"
            ' The item count is the number of PO1 lines collected, while the total quantity sums
            ' their parsed quantities.
            message &= "<tr><td colspan=""4"" height=""10px"">Total quantity: " & totalNumOfItems & "</td></tr>"
            message &= "</table>"

            Return message
        End Function

        ''' <summary>
        ''' Plain holder for one acknowledged line, with every value kept as text except statusType.
        ''' </summary>
        Public Class OrderItem
            Public code As String
            Public desc As String
            Public qty As String
            Public price As String
            Public status As String
            Public statusType As ItemStatus

            Public Sub New(ByVal code As String, ByVal desc As String, ByVal qty As String, ByVal price As String, ByVal status As String, ByVal statusType As ItemStatus)
                Me.code = code
                Me.desc = desc
                Me.qty = qty
                Me.price = price
                Me.status = status
                Me.statusType = statusType
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Collects the price-update results for one file; GetMessage turns them into an HTML summary
    ''' that is sent per store under the {Store} subject.
    ''' </summary>
    Public Class PriceChangeMessage
        Private m_date As DateTime = DateTime.MinValue
        Private m_vendorName As String
        ''' <summary>
        ''' Set only by SetVendorValid; while False, GetMessage returns the fixed no-vendor text and
        ''' ignores the items.
        ''' </summary>
        Private m_vendorValid As Boolean = False
        Private m_items As New ArrayList()

        Public Function GetTitle() As String
            Return "Item Prices Updated"
        End Function

        Public Function GetSubject() As String
            Return "Item Prices Updated"
        End Function

        ''' <summary>
        ''' ParsePriceUpdate uses this form; NotifyEntitiesByRoutingCode replaces {Store} with each
        ''' entity name.
        ''' </summary>
        Public Function GetSubjectWithStorePlaceholder() As String
            Return "{Store}: Item Prices Updated"
        End Function

        Public Sub SetInterchangeDate(ByVal interchangeDate As DateTime)
            m_date = interchangeDate
        End Sub

        Public Sub SetVendorName(ByVal vendorName As String)
            m_vendorName = vendorName
        End Sub

        Public Sub SetVendorValid()
            m_vendorValid = True
        End Sub

        ' add item to our price change collection
        Public Sub AddItem(ByVal vendorCode As String, ByVal description As String, ByVal oldPrice As Single, ByVal newPrice As Single, ByVal changeValid As Boolean, ByVal itemExists As Boolean)
            m_items.Add(New ChangedItem(vendorCode, description, oldPrice, newPrice, changeValid, itemExists))
        End Sub

        ' returns the price change message as aggregated HTML
        Public Function GetMessage() As String
            Dim message As String = ""

            ' check if vendor exists, bail out if vendor not found
            If Not m_vendorValid Then
                message &= "A price update file was found, but could not be associated with a vendor. As a result, no price updates have been made. Please check that vendor details have been set up correctly."
                Return message
            End If

            ' begin message    
            message &= "A price update file has been received from " & WebUtility.HtmlEncode(m_vendorName) & " on " & Format(m_date, "dd-MMM-yyyy HH:mm") & ".<br>"

            ' sort price changes
            Dim numValid As Integer = 0
            Dim numInvalid As Integer = 0
            Dim numNotFound As Integer = 0
            ' Every found item counts as updated, and found items outside the threshold also count
            ' in numInvalid. For example, two found items (one over the threshold) and one missing
            ' item give numValid 2, numInvalid 1 and numNotFound 1.
            For Each item As ChangedItem In m_items
                If item.exists Then
                    numValid += 1
                    If Not item.valid Then
                        numInvalid += 1
                    End If
                Else
                    numNotFound += 1
                End If
            Next
            message &= numValid & " items have been updated.<br><br>"

            ' get all items that aren't found
            If numNotFound > 0 Then
                ' Items that were not found are listed by code and description only, since they
                ' have no stored old price.
                message &= "<table>"
                message &= "<tr><th colspan=""2"" align=""left"" style=""border-bottom:1px solid black"">The following items have not been updated because they could not be found:</th></tr>"
                For Each item As ChangedItem In m_items
                    If Not item.exists Then
                        message &= "<tr>"
                        message &= "<td style=""PADDING-RIGHT:10px"">" & WebUtility.HtmlEncode(item.code) & "</td><td>" & WebUtility.HtmlEncode(item.desc) & "</td>"
                        message &= "</tr>"

                    End If
                Next
                message &= "</table><br>"
            End If

            ' get all items that have changed over threshhold
            If numInvalid > 0 Then
                message &= "<table>"
                message &= "<tr><th colspan=""4"" align=""left"" style=""border-bottom:1px solid black"">The following items have been updated, but have changed over " & PRICE_CHANGE_THRESHHOLD & "% in price:</th></tr>"
                message &= "<tr><th align=""left"">Item Code</th><th align=""left"">Description</th><th align=""left"">Old Price</th><th align=""left"">New Price</th></tr>"
                For Each item As ChangedItem In m_items
                    ' Shows found items flagged outside the threshold, with their old and new
                    ' prices.
                    If Not item.valid AndAlso item.exists Then
                        message &= "<tr style=""border-bottom:1px solid black"">"
                        message &= "<td style=""PADDING-RIGHT:10px"">" & WebUtility.HtmlEncode(item.code) & "</td><td>" & WebUtility.HtmlEncode(item.desc) & "</td><td>" & item.oldPrice & "</td><td>" & item.newPrice & "</td>"
                        message &= "</tr>"
                    End If
                Next
                message &= "</table>"
            End If

            Return message
        End Function


        ''' <summary>
        ''' One price line: exists records whether the vendor item was found, and valid records
        ''' whether the change stayed inside the threshold.
        ''' </summary>
        Public Class ChangedItem
            Public code As String
            Public desc As String
            Public oldPrice As Single
            Public newPrice As Single
            Public valid As Boolean
            Public exists As Boolean

            Public Sub New(ByVal code As String, ByVal desc As String, ByVal oldPrice As Single, ByVal newPrice As Single, ByVal valid As Boolean, ByVal exists As Boolean)
                Me.code = code
                Me.desc = desc
                Me.oldPrice = oldPrice
                Me.newPrice = newPrice
                Me.valid = valid
                Me.exists = exists
            End Sub

        End Class
    End Class
End Class
