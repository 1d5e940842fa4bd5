Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The level a task logs a message at (Task.Log writes levels up to its LogDebugLevel, 2 by default).</summary>
    Public Enum MessageImportance
        Normal = 1
    End Enum
End Namespace
