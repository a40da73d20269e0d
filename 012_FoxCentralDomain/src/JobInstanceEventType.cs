namespace FoxCentral.Domain
{
    /// <summary>
    /// Implicit values from zero; keep the order stable if the number is stored or sent.
    /// </summary>
    public enum JobInstanceEventType
    {
        Continued,
        Canceled,
        Paused,
        Completed,
        Terminated,
        Failed,
        Queued,
        Running,
        Stopped,
        FinishedEarly,
        UserTerminated,
        ProcessKill,
        Started = Running,
        Stoped = Stopped,
        Cancelled = Canceled,
    }
}
