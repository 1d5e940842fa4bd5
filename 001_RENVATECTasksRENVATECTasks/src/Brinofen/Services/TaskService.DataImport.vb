Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' The data import tasks' settings (table tbTaskDataImport, one row a task in tbTask) and their
    ''' stylesheets (tbTaskDataImportXSLT, applied in list order).
    ''' </summary>
    Partial Public Class TaskService
        ''' <summary>
        ''' Parameter names, split on spaces, in the exact order the values are passed in
        ''' AddDataImport and UpdateDataImport: 29 names for 29 values. A new setting needs its name
        ''' here and its value at the same position in both calls.
        ''' </summary>
        Private Shared ReadOnly DataImportParameters() As String = Split("TaskName TaskDescription ImportType ImportSourceType SourceFolder SourceFileName AuditLogFolder AuditLogFileName AuditLogLevel AutoStart DelimitedIncludesHeader DelimitedDelimiter EdiMapping ImportMapSourceSystemID ImportEntityID ImportMapEntity ImportMapEmployee ImportMapJob ImportMapSalesItem ImportMapSalesItemGroup ImportMapSalesItemDepartment ImportMapSalesItemCategory ImportMapItem ImportMapItemGroup ImportMapItemSubGroup ValidationMode PreprocessWithXSLT CSVFileSource Header")

        ''' <summary>Saves the settings and stylesheets under the task's name; returns its TaskNameId.</summary>
        Public Shared Function AddDataImport(ByVal name As String, ByVal description As String, ByVal importType As ImportService.ImportType, ByVal importSourceType As ImportService.ImportSourceType, ByVal sourceFolder As String, ByVal sourceFileName As String, ByVal auditLogFolder As String, ByVal auditLogFileName As String, ByVal auditLogLevel As ImportService.ImportLoggingLevel, ByVal autoStart As Boolean, ByVal delimitedHasHeader As Boolean, ByVal delimiter As String, ByVal ediMapping As EdiImportSourceProvider.EdiMapping, ByVal sourceSystemId As Long, ByVal importEntityId As Long, ByVal mapEntity As Boolean, ByVal mapEmployee As Boolean, ByVal mapJob As Boolean, ByVal mapSalesItem As Boolean, ByVal mapSalesItemGroup As Boolean, ByVal mapSalesItemDepartment As Boolean, ByVal mapSalesItemCategory As Boolean, ByVal mapItem As Boolean, ByVal mapItemGroup As Boolean, ByVal mapItemSubGroup As Boolean, ByVal validationMode As Boolean, ByVal preprocessWithXSLT As Boolean, ByVal xslts As List(Of DataImportXSLT), ByVal csvFileSource As Boolean, ByVal header As String) As Integer
            ' Enum arguments are passed as their integer values. The procedure's result is taken
            ' as the new task's TaskNameId.
            Dim nameId = ExecuteTaskProcedure("qryRENVATECTaskDataImport_Add", DataImportParameters, name, description, CInt(importType), CInt(importSourceType), sourceFolder, sourceFileName, auditLogFolder, auditLogFileName, CInt(auditLogLevel), autoStart, delimitedHasHeader, delimiter, CInt(ediMapping), sourceSystemId, importEntityId, mapEntity, mapEmployee, mapJob, mapSalesItem, mapSalesItemGroup, mapSalesItemDepartment, mapSalesItemCategory, mapItem, mapItemGroup, mapItemSubGroup, validationMode, preprocessWithXSLT, csvFileSource, header)
            ' Stylesheets are saved after the settings because they need the id. A result of 0 or
            ' less skips them.
            AddDataImportXSLTs(nameId, xslts)
            Return nameId
        End Function

        ''' <summary>Saves the settings and stylesheets of the task with that id (and renames it); returns the rows changed.</summary>
        Public Shared Function UpdateDataImport(ByVal nameId As Integer, ByVal name As String, ByVal description As String, ByVal importType As ImportService.ImportType, ByVal importSourceType As ImportService.ImportSourceType, ByVal sourceFolder As String, ByVal sourceFileName As String, ByVal auditLogFolder As String, ByVal auditLogFileName As String, ByVal auditLogLevel As ImportService.ImportLoggingLevel, ByVal autoStart As Boolean, ByVal delimitedHasHeader As Boolean, ByVal delimiter As String, ByVal ediMapping As EdiImportSourceProvider.EdiMapping, ByVal sourceSystemId As Long, ByVal importEntityId As Long, ByVal mapEntity As Boolean, ByVal mapEmployee As Boolean, ByVal mapJob As Boolean, ByVal mapSalesItem As Boolean, ByVal mapSalesItemGroup As Boolean, ByVal mapSalesItemDepartment As Boolean, ByVal mapSalesItemCategory As Boolean, ByVal mapItem As Boolean, ByVal mapItemGroup As Boolean, ByVal mapItemSubGroup As Boolean, ByVal validationMode As Boolean, ByVal preprocessWithXSLT As Boolean, ByVal xslts As List(Of DataImportXSLT), ByVal csvFileSource As Boolean, ByVal header As String) As Integer
            ' "TaskNameId" is put in front of the names so that they line up with nameId as the
            ' first value, giving 30 of each.
            Dim rows = ExecuteTaskProcedure("qryRENVATECTaskDataImport_Update", {"TaskNameId"}.Concat(DataImportParameters).ToArray(), nameId, name, description, CInt(importType), CInt(importSourceType), sourceFolder, sourceFileName, auditLogFolder, auditLogFileName, CInt(auditLogLevel), autoStart, delimitedHasHeader, delimiter, CInt(ediMapping), sourceSystemId, importEntityId, mapEntity, mapEmployee, mapJob, mapSalesItem, mapSalesItemGroup, mapSalesItemDepartment, mapSalesItemCategory, mapItem, mapItemGroup, mapItemSubGroup, validationMode, preprocessWithXSLT, csvFileSource, header)
            ' Stylesheets are saved whenever nameId is positive, whatever row count the update
            ' returned. They are numbered from 1 again.
            AddDataImportXSLTs(nameId, xslts)
            Return rows
        End Function

        ''' <summary>Deletes the task, its settings, stylesheets and schedule; returns the rows deleted.</summary>
        Public Shared Function DeleteDataImport(ByVal nameId As Integer, ByVal name As String) As Integer
            Return ExecuteTaskProcedure("qryRENVATECTaskDataImport_Delete", {"TaskNameId", "TaskName"}, nameId, name)
        End Function

        ''' <summary>The saved settings and stylesheets of the data import task of that name (for the Server Manager).</summary>
        Public Shared Function GetDataImport(ByVal name As String) As DataImportTask
            ' Looked up by name, not id. Only the first row is used.
            Dim rows = ServicesDb.Query("qryRENVATECTaskDataImport_Get", Nothing, "@TaskName", name).Rows
            ' Unlike the other getters, a missing task throws instead of returning Nothing.
            If rows.Count = 0 Then Throw New ArgumentException("No data import task is saved under the name " & name)
            Dim task As New DataImportTask
            ' Reflection copies each property whose name matches a column with a non-NULL value.
            ' Properties with a NULL or missing column keep their default. Convert.ChangeType must
            ' be able to turn the column value into the property's type, or it throws.
            For Each p In GetType(DataImportTask).GetProperties().Where(Function(x) rows(0).Table.Columns.Contains(x.Name) AndAlso Not IsDBNull(rows(0)(x.Name)))
                p.SetValue(task, Convert.ChangeType(rows(0)(p.Name), p.PropertyType))
            Next
            ' Stylesheets are fetched by the TaskNameId of the found row and kept in the order the
            ' procedure returns them.
            task.DataImportXSLTList = ServicesDb.Query("qryRENVATECTaskDataImportXSLT_List", Nothing, "@TaskNameId", rows(0)("TaskNameId")).Rows.Cast(Of DataRow)().
                Select(Function(r) New DataImportXSLT With {.TaskNameId = CInt(r("TaskNameId")), .XSLT = CStr(r("XSLT"))}).ToList()
            Return task
        End Function

        Private Shared Sub AddDataImportXSLTs(ByVal nameId As Integer, ByVal xslts As List(Of DataImportXSLT))
            ' A non-positive id is taken as a failed save and nothing is stored. A Nothing list
            ' adds nothing either, and an empty list adds no rows.
            If nameId <= 0 OrElse xslts Is Nothing Then Exit Sub
            For i = 0 To xslts.Count - 1
                ' Sequence is the 1-based list position, so a list [a, b] stores a as 1 and b as
                ' 2, keeping the order in which they are applied.
                ServicesDb.Execute("qryRENVATECTaskDataImportXSLT_Add", Nothing, "@TaskNameId", nameId, "@Sequence", i + 1, "@XSLT", xslts(i).XSLT)
            Next
        End Sub
    End Class
End Namespace
