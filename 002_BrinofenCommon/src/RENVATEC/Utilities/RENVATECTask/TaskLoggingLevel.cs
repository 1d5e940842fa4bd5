namespace RENVATEC.Utilities.RENVATECTask
{
    /// <summary>
    /// Levels of Task.Log: a line is written when its level is at most the task's LogDebugLevel
    /// (default 2). None is always written; Information as the task's own "Info:" lines.
    /// </summary>
    public enum TaskLoggingLevel
    {
        None = 0,
        Information = 2
    }
}
