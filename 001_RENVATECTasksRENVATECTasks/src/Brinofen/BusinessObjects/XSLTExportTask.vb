Namespace Global.Brinofen.BusinessObjects
    ''' <summary>An XSLT export task's definition (tbTask and tbTaskXSLTExport).</summary>
    Public Class XSLTExportTask
        ''' <summary>
        ''' Integer, the same type as MultiTaskStep.TaskNameId and DataImportXSLT.TaskNameId.
        ''' </summary>
        Public Property TaskNameId As Integer
        Public Property TaskName As String
        Public Property TaskDescription As String
        ''' <summary>
        ''' A new XSLTExportTask has every flag False, every number 0 and every string Nothing until
        ''' it is loaded.
        ''' </summary>
        Public Property AutoStart As Boolean
        Public Property ExportDestination As String
        Public Property ExportMissingDays As Boolean
        ''' <summary>
        ''' Each output option pairs a flag with its settings (Concatenation with
        ''' ConcatenationXSLTManagerID and ConcatenationFileName; likewise Compression, the
        ''' confirmations, ConcatenateAll and CompressAll); the settings are held whether or not the
        ''' flag is on.
        ''' </summary>
        Public Property Concatenation As Boolean
        Public Property ConcatenationXSLTManagerID As Long
        Public Property ConcatenationFileName As String
        Public Property Compression As Boolean
        Public Property CompressionFileName As String
        Public Property ConfirmationSuccess As Boolean
        Public Property ConfirmationSuccessFileName As String
        Public Property ConfirmationError As Boolean
        Public Property ConfirmationErrorFileName As String
        Public Property CreateEmptyFiles As Boolean
        Public Property ArchiveAfterSent As Boolean
        Public Property ExportAllPendingDays As Boolean
        Public Property UseManagerFrequency As Boolean
        Public Property CombineEntity As Boolean
        Public Property ConcatenateAll As Boolean
        Public Property ConcatenateAllXSLTManagerID As Long
        Public Property ConcatenateAllFileName As String
        Public Property CompressAll As Boolean
        Public Property CompressAllFileName As String
        Public Property ExportCurrentDay As Boolean
        Public Property OverwriteExistingFiles As Boolean
        Public Property PeriodEndDateInFilename As Boolean
        ''' <summary>
        ''' QueueMessageType and QueueMessageRetry are Short (at most 32767); the retry interval,
        ''' delay and priority that follow are Integer.
        ''' </summary>
        Public Property QueueMessageType As Short
        Public Property QueueMessageRetry As Short
        Public Property QueueMessageRetryInterval As Integer
        Public Property QueueMessageDelay As Integer
        Public Property RunFromExportQueue As Boolean
        ''' <summary>
        ''' A Short code, not an enum; this class gives no meaning to its values.
        ''' </summary>
        Public Property ExportDateRangeType As Short
        Public Property ValidateExportRule As Boolean
        Public Property ExportRuleName As String
        Public Property OverwriteQueueMessage As Boolean
        Public Property ExportNonTradingDay As Boolean
        ''' <summary>
        ''' An Integer, so an unset task has queue number 0.
        ''' </summary>
        Public Property RunOnQueueNumber As Integer
        Public Property AvailableInMxConnect As Boolean
        Public Property QueueMessagePriority As Integer
        Public Property PerformValidationBeforeQueueMessageCreated As Boolean
        Public Property DontRunBeforeStoreClose As Boolean
    End Class
End Namespace
