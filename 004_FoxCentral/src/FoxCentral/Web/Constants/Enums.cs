/*
 * Enumerations shared by scheduling, datasets, job instances, bot tasks, error pages and user
 * validation.
 */
namespace FoxCentral.Web.Constants;

public enum ConfigureScheduleStatus
{
    Configured,
    InvalidStartDate,
    InvalidEndDate,
    InvalidDaysOfWeek,
    InvalidInterval,
    InvalidExactRuns
}

public enum DataSetFileOptions
{
    Upload,
    Share
}

/// <summary>
/// Per-instance bot states, listed as assignment, then pre-task start and finish, then post-task
/// start and finish.
/// </summary>
public enum JobInstanceBotStatus
{
    Assigned,
    PreTaskStarted,
    PreTaskCompleted,
    PostTaskStarted,
    PostTaskCompleted
}

public enum JobVariableType
{
    Input,
    Output
}

public enum QueuedJobInstanceStatus
{
    Queued,
    Running,
    Paused,
    Terminated,
    Stopped,
    Completed,
    /// <summary>
    /// Alias of Queued: both names share the value 0 and compare equal.
    /// </summary>
    Pending = Queued
}

public enum RpaErrorCode
{
    Default,
    CertificateBindingFailed
}

public enum ValidateUserStatus
{
    Fail,
    Success,
    Duplicate
}
