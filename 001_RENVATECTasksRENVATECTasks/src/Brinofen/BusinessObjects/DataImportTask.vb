Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The settings of one data import task (tbTaskDataImport); the enums are kept as their byte values.</summary>
    Public Class DataImportTask
        Public Property TaskName As String
        Public Property TaskDescription As String
        Public Property AutoStart As Boolean
        ''' <summary>
        ''' ImportType, ImportSourceType, AuditLogLevel and EdiMapping are Byte, so each holds 0 to
        ''' 255 and an enum value outside that range cannot be kept.
        ''' </summary>
        Public Property ImportType As Byte
        Public Property ImportSourceType As Byte
        Public Property AuditLogLevel As Byte
        Public Property EdiMapping As Byte
        Public Property SourceFolder As String
        Public Property SourceFileName As String
        Public Property AuditLogFolder As String
        Public Property AuditLogFileName As String
        Public Property DelimitedIncludesHeader As Boolean
        Public Property DelimitedDelimiter As String
        Public Property Header As String
        ''' <summary>
        ''' Long IDs; unset they are 0, not Nothing.
        ''' </summary>
        Public Property ImportMapSourceSystemID As Long
        Public Property ImportEntityID As Long
        ''' <summary>
        ''' The ImportMap flags are independent Booleans, each False until set.
        ''' </summary>
        Public Property ImportMapEntity As Boolean
        Public Property ImportMapEmployee As Boolean
        Public Property ImportMapJob As Boolean
        Public Property ImportMapSalesItem As Boolean
        Public Property ImportMapSalesItemGroup As Boolean
        Public Property ImportMapSalesItemDepartment As Boolean
        Public Property ImportMapSalesItemCategory As Boolean
        Public Property ImportMapItem As Boolean
        Public Property ImportMapItemGroup As Boolean
        Public Property ImportMapItemSubGroup As Boolean
        Public Property ValidationMode As Boolean
        Public Property PreprocessWithXSLT As Boolean
        Public Property CSVFileSource As Boolean
        ''' <summary>
        ''' Created empty with each task, so stylesheets can be added without assigning a list
        ''' first; the list's order is the order the XML source passes through them.
        ''' </summary>
        Public Property DataImportXSLTList As New List(Of DataImportXSLT)
    End Class
End Namespace
