/*
 * Names bot state changes, numbered from Connected at 0 to InitializingSucceeded at 15; the
 * members after that are aliases and add no new values.
 */
namespace FoxCentral.Domain
{
    public enum BotEventType
    {
        Connected,
        Paused,
        Continued,
        Terminated,
        PreTaskCompleted,
        PostTaskCompleted,
        PreTaskStarted,
        PostTaskStarted,
        Stopped,
        Warning,
        Error,
        Idle,
        AccessRequested,
        Healthy,
        Running,
        InitializingSucceeded,
        /// <summary>
        /// Cancelled is 3, Resumed and ExitStandby are 2, so at runtime they cannot be told apart
        /// from their targets.
        /// </summary>
        Cancelled = Terminated,
        Resumed = Continued,
        ExitStandby = Continued,
        PreStart = PreTaskStarted,
        PostStart = PostTaskStarted,
        PreTaskComplete = PreTaskCompleted,
    }
}
