' Finds work orders that are still unapproved after a configured period and emails each store a
' table of its own overdue orders, in two tiers. In each class, ProcessTask marks the task
' running, fetches the unapproved orders for its period (AreaManagerPeriod for level 1,
' HeadOfficePeriod for level 2) and passes them to ProcessSendNotification. That method groups the
' orders by the EntityID of each order's asset into WorkOrderNotificationData entries. Then, for
' each entry, it builds an HTML body with BuildEmailBody, reads the entity's contact email and
' sends one notification of the level's type. The two classes follow the same steps and differ
' only in period and notification type.
Imports System.Text
Imports Brinofen.BusinessObjects.AssetManagement
Imports Brinofen.BusinessObjects.AutoNotification


Public Class TaskUnapprovedWorkOrderLevel1Alerts
    Inherits Task

    ''' <summary>
    ''' Supplies the look-back period, which is read when ProcessTask runs rather than at
    ''' construction, so later changes to the same options object take effect on the next run.
    ''' </summary>
    Private _options As Mx.BusinessObjects.WorkOrderTaskOptions

    Public Sub New(ByVal options As Mx.BusinessObjects.WorkOrderTaskOptions)
        MyBase.New()
        _options = options
    End Sub

    Public Sub New(ByVal Name As String, ByVal options As Mx.BusinessObjects.WorkOrderTaskOptions)
        MyBase.New(Name)
        _options = options
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' A task that could not be marked running is left in Err by the Finally.
            If Not SetTaskRunning() Then Exit Sub
            SetStatusMsg("Processing Unapproved Work Order Level 1 Alerts")
            ' Only AreaManagerPeriod is passed, and the service decides which orders count as
            ' unapproved for that period.
            Dim workOrders As AssetWorkOrderList = Mx.Services.AssetManagement.AssetWorkOrderService.GetUnapprovedWorkOrders(_options.AreaManagerPeriod)
            ProcessSendNotification(AutoNotificationType.UnapprovedWorkOrderLevel1Alert, workOrders)


        Finally
            ' Runs even when the fetch or the sends throw, so the task is marked completed unless
            ' Status is already Err, and any exception still propagates after this.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Example: orders A and C on assets of entity 5 and order B on an asset of entity 7 give two
    ''' entries, 5 with [A, C] and 7 with [B], so two emails are sent. An entry's UserID comes from
    ''' the asset of its first order, and later orders in the group do not change it.
    ''' </summary>
    Private Sub ProcessSendNotification(ByVal NotificationType As AutoNotificationType, ByVal workOrders As AssetWorkOrderList)

        Dim notifications As New Dictionary(Of Long, WorkOrderNotificationData)

        ' An empty list creates no entries, so nothing is sent.
        For i As Integer = 0 To workOrders.Count - 1

            ' One asset lookup is made per order, repeated even when several orders share an
            ' asset.
            Dim asset As Asset = Mx.Services.AssetManagement.AssetService.GetById(workOrders(i).AssetID)
            If notifications.ContainsKey(asset.EntityID) Then
                Dim notificationData As WorkOrderNotificationData = notifications(asset.EntityID)
                notificationData.WorkOrders.Add(workOrders(i))
                ' notificationData is the same object held in the dictionary, so the Add above
                ' already updated the entry and this write stores the same reference again.
                notifications(asset.EntityID) = notificationData
            Else
                Dim notificationData As New WorkOrderNotificationData()
                notificationData.StoreID = asset.EntityID
                notificationData.UserID = asset.UserID
                notificationData.WorkOrders.Add(workOrders(i))
                notifications.Add(asset.EntityID, notificationData)
            End If
        Next

        Dim notificationEnumerator As IDictionaryEnumerator
        ' Emails go out in the dictionary's enumeration order. Reading notifications(storeId)
        ' inside the loop does not modify the dictionary, so the enumeration stays valid.
        notificationEnumerator = CType(notifications.GetEnumerator, IDictionaryEnumerator)
        While notificationEnumerator.MoveNext
            Dim storeId As Integer = notificationEnumerator.Key
            Dim bodyText As String = BuildEmailBody(notifications(storeId).WorkOrders)
            ' Takes Contact_Email from the first row of the first table. An entity with no row or
            ' a null email makes this throw, which ends the loop and leaves the remaining entities
            ' without an email.
            Dim email As String = CStr(Mx.Services.EntityService.GetByEntityID(storeId, Nothing).Tables(0).Rows(0).Item("Contact_Email"))
            ' The level 1 type is passed directly, together with the entry's UserID and the entity
            ' id as the store.
            Mx.Services.AutoNotificationService.SendAssetWorkOrderStatusChange(AutoNotificationType.UnapprovedWorkOrderLevel1Alert, "", email, bodyText, Nothing, notifications(storeId).UserID, storeId)
        End While
    End Sub

    ''' <summary>
    ''' Builds a header row, then one row per order with its id, its HTML-encoded problem
    ''' description and its logged time in 24-hour yyyy-MM-dd HH:mm form. Only the description is
    ''' encoded. Each group holds at least one order, so the table always has a data row.
    ''' </summary>
    Private Function BuildEmailBody(ByVal workOrders As AssetWorkOrderList) As String
        Dim str As New StringBuilder
        str.Append("<table>")
        str.Append("<tr><td>ID</td><td>Work Order</td><td>Date Logged</td></tr>")
        For i As Integer = 0 To workOrders.Count - 1
            str.AppendFormat("<tr><td>{0}</td><td>{1}</td><td>{2}</td></tr>", workOrders(i).AssetWorkOrderID.ToString(), System.Net.WebUtility.HtmlEncode(workOrders(i).ProblemDescription), workOrders(i).LoggedDate.ToString("yyyy-MM-dd HH:mm"))
        Next
        str.Append("</table>")

        Return str.ToString
    End Function

    ''' <summary>
    ''' Per-entity accumulator, keyed in the dictionary by StoreID. WorkOrders starts as an empty
    ''' list, so a new instance can be added to at once.
    ''' </summary>
    Private Class WorkOrderNotificationData
        Private _StoreID As Long
        Private _UserID As Long
        Private _WorkOrders As AssetWorkOrderList = New AssetWorkOrderList()

        Public Property UserID() As Long
            Get
                Return _UserID
            End Get
            Set(ByVal value As Long)
                _UserID = value
            End Set
        End Property

        Public Property StoreID() As Long
            Get
                Return _StoreID
            End Get
            Set(ByVal value As Long)
                _StoreID = value
            End Set
        End Property

        Public Property WorkOrders() As AssetWorkOrderList
            Get
                Return _WorkOrders
            End Get
            Set(ByVal value As AssetWorkOrderList)
                _WorkOrders = value
            End Set
        End Property
    End Class

End Class

''' <summary>
''' Second tier: the same grouping and email steps as level 1, driven by HeadOfficePeriod and
''' sending the level 2 notification type.
''' </summary>
Public Class TaskUnapprovedWorkOrderLevel2Alerts
    Inherits Task

    Private _options As Mx.BusinessObjects.WorkOrderTaskOptions

    Public Sub New(ByVal options As Mx.BusinessObjects.WorkOrderTaskOptions)
        MyBase.New()
        _options = options
    End Sub

    Public Sub New(ByVal Name As String, ByVal options As Mx.BusinessObjects.WorkOrderTaskOptions)
        MyBase.New(Name)
        _options = options
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' As in level 1, the Finally leaves the task in Err when this exits early.
            If Not SetTaskRunning() Then Exit Sub
            SetStatusMsg("Processing Unapproved Work Order Level 2 Alerts")
            ' HeadOfficePeriod selects the orders here, so the two tiers can report different sets
            ' from the same options object.
            Dim workOrders As AssetWorkOrderList = Mx.Services.AssetManagement.AssetWorkOrderService.GetUnapprovedWorkOrders(_options.HeadOfficePeriod)
            ProcessSendNotification(AutoNotificationType.UnapprovedWorkOrderLevel2Alert, workOrders)


        Finally
            ' Same completion rule as level 1: the task is completed unless Status is already Err,
            ' and any exception propagates afterwards.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub ProcessSendNotification(ByVal NotificationType As AutoNotificationType, ByVal workOrders As AssetWorkOrderList)

        Dim notifications As New Dictionary(Of Long, WorkOrderNotificationData)

        For i As Integer = 0 To workOrders.Count - 1

            ' As in level 1, the first order seen for an entity fixes that entry's UserID.
            Dim asset As Asset = Mx.Services.AssetManagement.AssetService.GetById(workOrders(i).AssetID)
            If notifications.ContainsKey(asset.EntityID) Then
                Dim notificationData As WorkOrderNotificationData = notifications(asset.EntityID)
                notificationData.WorkOrders.Add(workOrders(i))
                notifications(asset.EntityID) = notificationData
            Else
                Dim notificationData As New WorkOrderNotificationData()
                notificationData.StoreID = asset.EntityID
                notificationData.UserID = asset.UserID
                notificationData.WorkOrders.Add(workOrders(i))
                notifications.Add(asset.EntityID, notificationData)
            End If
        Next

        Dim notificationEnumerator As IDictionaryEnumerator
        notificationEnumerator = CType(notifications.GetEnumerator, IDictionaryEnumerator)
        While notificationEnumerator.MoveNext
            Dim storeId As Integer = notificationEnumerator.Key
            Dim bodyText As String = BuildEmailBody(notifications(storeId).WorkOrders)
            ' Same lookup as level 1: a missing row or a null email throws and stops the sends
            ' still pending.
            Dim email As String = CStr(Mx.Services.EntityService.GetByEntityID(storeId, Nothing).Tables(0).Rows(0).Item("Contact_Email"))
            Mx.Services.AutoNotificationService.SendAssetWorkOrderStatusChange(AutoNotificationType.UnapprovedWorkOrderLevel2Alert, "", email, bodyText, Nothing, notifications(storeId).UserID, storeId)
        End While
    End Sub

    Private Function BuildEmailBody(ByVal workOrders As AssetWorkOrderList) As String
        Dim str As New StringBuilder
        str.Append("<table>")
        str.Append("<tr><td>ID</td><td>Work Order</td><td>Date Logged</td></tr>")
        For i As Integer = 0 To workOrders.Count - 1
            str.AppendFormat("<tr><td>{0}</td><td>{1}</td><td>{2}</td></tr>", workOrders(i).AssetWorkOrderID.ToString(), System.Net.WebUtility.HtmlEncode(workOrders(i).ProblemDescription), workOrders(i).LoggedDate.ToString("yyyy-MM-dd HH:mm"))
        Next
        str.Append("</table>")

        Return str.ToString
    End Function

    Private Class WorkOrderNotificationData
        Private _StoreID As Long
        Private _UserID As Long
        Private _WorkOrders As AssetWorkOrderList = New AssetWorkOrderList()

        Public Property UserID() As Long
            Get
                Return _UserID
            End Get
            Set(ByVal value As Long)
                _UserID = value
            End Set
        End Property

        Public Property StoreID() As Long
            Get
                Return _StoreID
            End Get
            Set(ByVal value As Long)
                _StoreID = value
            End Set
        End Property

        Public Property WorkOrders() As AssetWorkOrderList
            Get
                Return _WorkOrders
            End Get
            Set(ByVal value As AssetWorkOrderList)
                _WorkOrders = value
            End Set
        End Property
    End Class

End Class
