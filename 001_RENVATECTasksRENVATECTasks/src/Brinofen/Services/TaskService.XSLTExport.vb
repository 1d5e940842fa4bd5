Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' The XSLT export tasks' definitions (tbTaskXSLTExport, one row a task in tbTask), their
    ''' profiles (tbTaskXSLTExportDetail) and zones (tbTaskXSLTExportZone).
    ''' </summary>
    Partial Public Class TaskService
        ''' <summary>The settings in the order the callers pass them; the details and zones are comma-joined ids.</summary>
        Private Shared ReadOnly XSLTExportParameters() As String = Split("TaskName TaskDescription ExportDestination ExportMissingDays Concatenation ConcatenationXSLTManagerID ConcatenationFileName Compression CompressionFileName ConfirmationSuccess ConfirmationSuccessFileName ConfirmationError ConfirmationErrorFileName CreateEmptyFiles ArchiveAfterSent AutoStart ConcatenateAll ConcatenateAllXSLTManagerID ConcatenateAllFileName CompressAll CompressAllFileName ExportDetails ExportZones ExportCurrentDay OverwriteExistingFiles PeriodEndDateInFilename QueueMessageType QueueMessageDelay QueueMessageRetry QueueMessageRetryInterval RunFromExportQueue ExportDateRangeType ValidateExportRule ExportRuleName OverwriteQueueMessage ExportNonTradingDay DontRunBeforeStoreClose AvailableInMxConnect CombineEntity RunOnQueueNumber QueueMessagePriority PerformValidationBeforeQueueMessageCreated")

        ''' <summary>Saves a definition under its name (the settings of XSLTExportParameters); returns its TaskNameId.</summary>
        Public Shared Function AddXSLTExport(ByVal ParamArray settings() As Object) As Integer
            Return UpdateXSLTExport(0, settings)
        End Function

        ''' <summary>Saves the definition of the task with that id (and renames it); returns its TaskNameId, 0 when there is no such task.</summary>
        Public Shared Function UpdateXSLTExport(ByVal nameId As Integer, ByVal ParamArray settings() As Object) As Integer
            Return ExecuteTaskProcedure("qryRENVATECTaskXSLTExport_Save", {"TaskNameId"}.Concat(XSLTExportParameters).ToArray(), {CObj(nameId)}.Concat(settings).ToArray())
        End Function

        ''' <summary>Deletes the task, its definition, profiles, zones and schedule; returns the rows deleted.</summary>
        Public Shared Function DeleteXSLTExport(ByVal nameId As Integer, ByVal name As String) As Integer
            Return ExecuteTaskProcedure("qryRENVATECTaskXSLTExport_Delete", {"TaskNameId", "TaskName"}, nameId, name)
        End Function

        ''' <summary>The task's profiles: XSLTManagerID.</summary>
        Public Shared Function GetXSLTExportDetails(ByVal taskNameId As Integer) As DataSet
            Return ServicesDb.Fill("qryRENVATECTaskXSLTExportDetail_ListByTaskNameId", Nothing, "@TaskNameId", taskNameId)
        End Function

        ''' <summary>The task's zones: ZoneID.</summary>
        Public Shared Function GetXSLTExportZones(ByVal taskNameId As Integer) As DataSet
            Return ServicesDb.Fill("qryRENVATECTaskXSLTExportZone_ListByTaskNameId", Nothing, "@TaskNameId", taskNameId)
        End Function

        ''' <summary>The stored definition of that name, or Nothing.</summary>
        Public Shared Function GetXSLTExport(ByVal name As String) As XSLTExportTask
            Dim row = ServicesUtility.GetFirstRow(ServicesDb.Fill("qryRENVATECTaskXSLTExport_GetByName", Nothing, "@TaskName", name))
            If row Is Nothing Then Return Nothing
            Dim task As New XSLTExportTask
            For Each column As DataColumn In row.Table.Columns
                Dim [property] = GetType(XSLTExportTask).GetProperty(column.ColumnName)
                If [property] IsNot Nothing AndAlso Not IsDBNull(row(column)) Then [property].SetValue(task, Convert.ChangeType(row(column), [property].PropertyType))
            Next
            Return task
        End Function
    End Class
End Namespace
