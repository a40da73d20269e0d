/*
 * Names work events 0 to 8; the remaining twelve names are aliases.
 */
namespace FoxCentral.Domain
{
    public enum WorkEventType
    {
        Started,
        Completed,
        Failed,
        Continued,
        Paused,
        Terminated,
        Stopped,
        New,
        Skipped,
        Created = Started,
        Resumed = Continued,
        Resume = Continued,
        Start = Started,
        Success = Completed,
        End = Completed,
        Suspend = Paused,
        Terminate = Terminated,
        Cancelled = Terminated,
        Failure = Failed,
        Error = Failed,
        /// <summary>
        /// Finished maps to Stopped (6), not to Completed (1).
        /// </summary>
        Finished = Stopped
    }
}
