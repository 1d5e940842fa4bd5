Partial Public Class TaskReports
    ''' <summary>
    ''' Opens the workbook in Excel, refreshes its data and saves it. False when Excel fails; the
    ''' error is left in Err for the caller's audit entry.
    ''' </summary>
    Private Function StandardExcelRegenerate(ByVal sFileName As String) As Boolean
        On Error Resume Next
        Dim excel As Object = CreateObject("Excel.Application")
        If Err.Number <> 0 Then Return False
        Dim workbook As Object = excel.Workbooks.Open(sFileName)
        If Err.Number = 0 Then workbook.RefreshAll()
        If Err.Number = 0 Then workbook.Save()
        If Err.Number = 0 Then workbook.Close(False)
        StandardExcelRegenerate = (Err.Number = 0)
        excel.Quit()
    End Function
End Class
