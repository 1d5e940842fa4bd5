Namespace Global.RENVATEC.Utilities
    ''' <summary>Task log levels (Task.Log(level, ...) writes those up to the task's LogDebugLevel).</summary>
    Public Enum LogLevels
        LogBasic = 1
    End Enum
End Namespace
