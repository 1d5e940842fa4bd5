Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class ActionItemService
        ''' <summary>
        ''' The instances of the filter's action type on each day from StartDate to EndDate, by day;
        ''' with activeOnly, of active items only. Report items (type 5) come as ReportActionItem.
        ''' </summary>
        Public Shared Function GetAllInstances(ByVal filter As ActionItemFilterArguments, ByVal activeOnly As Boolean) As Dictionary(Of DateTime, ActionItemInstanceList)
            ' Keys are the ActionItemDate values exactly as the query returns them, so two rows
            ' whose dates differ only in time of day fall under separate keys.
            Dim instances As New Dictionary(Of DateTime, ActionItemInstanceList)
            For Each row As DataRow In ServicesDb.Fill("qryRENVATECActionItem_ListInstances", Nothing, "@StartDate", filter.StartDate, "@EndDate", filter.EndDate,
                                                             "@ActionTypeID", filter.ActionTypeID, "@ActiveOnly", activeOnly).Tables(0).Rows
                ' Rows of action type 5 become ReportActionItem, filled with report file, timing
                ' and mail from the row; any other type becomes a plain ActionItem and those
                ' columns are not read.
                Dim item = If(CInt(row("ActionTypeID")) = 5, New ReportActionItem With {.ReportFileName = row("ReportFileName").ToString(),
                    .ReportTiming = row("ReportTiming").ToString(), .EMail = row("EMail").ToString()}, New ActionItem)
                item.ActionItemID = CLng(row("ActionItemID"))
                item.Title = row("Title").ToString()
                item.EntityID = CLng(row("EntityID"))
                Dim day = CDate(row("ActionItemDate"))
                ' The first row of a day creates that day's list; later rows of the same day are
                ' appended in query order.
                If Not instances.ContainsKey(day) Then instances.Add(day, New ActionItemInstanceList)
                instances(day).Add(New ActionItemInstance With {.ActionItemDate = day, .ActionItem = item, .Title = item.Title})
            Next
            ' A day with no rows has no key, and no rows at all gives an empty dictionary, so
            ' callers must check ContainsKey.
            Return instances
        End Function
    End Class
End Namespace
