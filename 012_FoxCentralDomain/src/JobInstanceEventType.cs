/*
 * Records job run events with values 0 to 8.
 */
namespace FoxCentral.Domain
{
    public enum JobInstanceEventType
    {
        Continued,
        Canceled,
        Paused,
        Completed,
        Terminated,
        Failed,
        Stopped,
        FinishedEarly,
        ProcessKill,
        /// <summary>
        /// Queued, Running and Started all equal Continued (0), so they read back identically.
        /// </summary>
        Queued = Continued,
        Running = Continued,
        UserTerminated = Stopped,
        Started = Running,
        Stoped = Stopped,
        Cancelled = Canceled,
    }
}
