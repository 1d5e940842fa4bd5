Imports System.IO
Imports Brinofen.Configuration
Imports Brinofen.Services

Namespace Global.Brinofen.Reporting
    Public Class ReportUtility
        Public Enum ReportCreationOptions
            None
        End Enum

        ''' <summary>Sets the value of a parameter the report takes; others are left alone.</summary>
        Public Shared Sub SetParameterValue(ByVal report As IMxReport, ByVal type As ReportParameter.ParameterType, ByVal value As String)
            If report.ParameterSet.ContainsKey(type) Then report.ParameterSet(type).Value = value
        End Sub

        ''' <summary>
        ''' Produces the report into a new file in TempReportFolder and returns its path. The
        ''' renderer here writes PDF; uploadImmediately and the fifth argument are not used.
        ''' </summary>
        Public Shared Function ProduceReport(ByVal report As IMxReport, ByVal format As String, Optional ByVal requestedBy As String = "",
                                             Optional ByVal uploadImmediately As Boolean = False, Optional ByVal context As Object = Nothing,
                                             Optional ByVal options As ReportCreationOptions = ReportCreationOptions.None) As String
            Dim fileName = Path.GetFileNameWithoutExtension(report.ReportName) & "_" & Guid.NewGuid().ToString("N") & "." & format.ToLowerInvariant()
            Dim file = Path.Combine(MxAppSettings.TempReportFolder, fileName)
            Render(report, file, requestedBy)
            Return file
        End Function

        ''' <summary>
        ''' Fills the parameters that have a fill function, runs the report's procedure with every
        ''' parameter that has a value as @Name (the procedure's default stands for the others) and
        ''' has the renderer write the title, parameters and rows to file.
        ''' </summary>
        Friend Shared Sub Render(ByVal report As IMxReport, ByVal file As String, ByVal requestedBy As String)
            For Each parameter In report.ParameterSet.Values
                If parameter.FillParameter IsNot Nothing Then parameter.Value = parameter.FillParameter(report.ParameterSet)
            Next
            Dim values = report.ParameterSet.Values.Where(Function(p) p.Value IsNot Nothing).SelectMany(Function(p) New Object() {"@" & p.Type.ToString(), p.Value}).ToArray()
            Dim rows = ServicesDb.Fill(report.DataProcedure, Nothing, values).Tables(0)
            Dim shown = report.ParameterSet.Values.Select(Function(p) New KeyValuePair(Of String, String)(p.Type.ToString(), p.Value)).ToList()
            shown.Add(New KeyValuePair(Of String, String)("Requested by", requestedBy))
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            ReportRenderer.PdfReportWriter.Write(file, report.Title, shown, rows)
        End Sub
    End Class
End Namespace
