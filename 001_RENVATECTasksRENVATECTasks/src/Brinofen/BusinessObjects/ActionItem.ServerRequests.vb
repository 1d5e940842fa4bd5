Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A scheduled action of a store (an order, a delivery, a report, ...).</summary>
    Partial Public Class ActionItem
        Public Property ActionItemID As Long
        Public Property Title As String
        Public Property EntityID As Long
    End Class

    ''' <summary>An action that mails a report: the report, the day(s) it covers and where it goes.</summary>
    Partial Public Class ReportActionItem
        Inherits ActionItem
        Public Property ReportFileName As String
        Public Property ReportTiming As String
        Public Property EMail As String
    End Class

    ''' <summary>An action item on one of its days.</summary>
    Partial Public Class ActionItemInstance
        Public Property ActionItemDate As Date
        Public Property ActionItem As ActionItem
        Public Property Title As String
    End Class

    Partial Public Class ActionItemInstanceList
        Inherits List(Of ActionItemInstance)
    End Class

    Partial Public Class ActionItemFilterArguments
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property ActionTypeID As Integer
    End Class
End Namespace
