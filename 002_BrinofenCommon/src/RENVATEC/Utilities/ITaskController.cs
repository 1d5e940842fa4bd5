namespace RENVATEC.Utilities
{
    /// <summary>
    /// What long work asks of the task that runs it: whether to stop, and where to show progress.
    /// </summary>
    public interface ITaskController
    {
        bool IsCancelled();
        void SetStatusMsg(string message);
    }
}
