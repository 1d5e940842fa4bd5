Imports Brinofen.Services

Namespace Global.Brinofen.Reporting
    ''' <summary>A report as its definition (tbReport) gives it: title, data procedure and parameters.</summary>
    Public Interface IMxReport
        ReadOnly Property ReportName As String
        ReadOnly Property Title As String
        ReadOnly Property DataProcedure As String
        ReadOnly Property ParameterSet As ParameterCollection
    End Interface

    Public Class MxReport
        Implements IMxReport

        Public Sub New(ByVal reportName As String, ByVal title As String, ByVal dataProcedure As String)
            Me.ReportName = reportName
            Me.Title = title
            Me.DataProcedure = dataProcedure
        End Sub

        Public ReadOnly Property ReportName As String Implements IMxReport.ReportName
        Public ReadOnly Property Title As String Implements IMxReport.Title
        Public ReadOnly Property DataProcedure As String Implements IMxReport.DataProcedure
        ''' <summary>
        ''' Starts empty for each report; CreateReport adds one entry per parameter row, keyed by
        ''' its type.
        ''' </summary>
        Public ReadOnly Property ParameterSet As New ParameterCollection Implements IMxReport.ParameterSet
    End Class

    Public Class ReportFactory
        ''' <summary>
        ''' The report of that name from its definition in the database; an unknown name throws.
        ''' The callers' further arguments ("" and False) are not used here.
        ''' </summary>
        Public Shared Function CreateReport(ByVal reportName As String, Optional ByVal reportPath As String = "", Optional ByVal cached As Boolean = False) As IMxReport
            ' Rows are read as one per parameter, and the Title and DataProcedure come from the
            ' first row only.
            Dim rows = ServicesDb.Fill("qryRENVATECReport_GetByName", Nothing, "@ReportName", reportName).Tables(0).Rows
            If rows.Count = 0 Then Throw New ArgumentException("No report is defined under the name " & reportName)
            Dim report As New MxReport(reportName, CStr(rows(0)("Title")), CStr(rows(0)("DataProcedure")))
            For Each row As DataRow In rows
                ' A row with a DBNull ParameterType adds no parameter, yet as the first row it
                ' still supplies the title and procedure.
                If row("ParameterType") IsNot DBNull.Value Then
                    ' Enum.Parse is called without ignoreCase, so the stored name must match a
                    ' member exactly, such as "BeginDate"; an unknown name throws
                    ' ArgumentException.
                    Dim type = CType([Enum].Parse(GetType(ReportParameter.ParameterType), CStr(row("ParameterType"))), ReportParameter.ParameterType)
                    ' Dictionary.Add throws when two rows name the same type, so each type may
                    ' appear only once per report.
                    report.ParameterSet.Add(type, New ReportParameter(type))
                End If
            Next
            Return report
        End Function
    End Class
End Namespace
