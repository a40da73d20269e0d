/*
 * Contract for the tracker of queued job instances. It holds them in a linked list, records which
 * bots are assigned to each instance and at which JobInstanceBotStatus, hands out a bot's next
 * work item, and moves instances through pause, stop, cancel, continue and completion. Callers
 * identify instances by jobInstanceId and bots by botId.
 */
using FoxCentral.Integration.Models;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Models;

namespace FoxCentral.Web.BackgroundServices;

public interface IWorkTracker
{
    /// <summary>
    /// Has a setter, so callers can replace the whole queue as well as read it.
    /// </summary>
    LinkedList<QueuedJobInstance> QueuedJobInstances { get; set; }
    void TrackJobInstance(QueuedJobInstance queuedJobInstance);
    bool BotIsAssigned(int botId);
    QueuedJobInstanceStatus GetJobInstanceStatus(int jobInstanceId);
    QueuedJobInstance GetNextJobInstanceForBot(int botId);
    BotStatusUpdate GetInternalBotStatus(int botId);
    bool EnsureJobInstanceState(int jobInstanceId);
    IEnumerable<ActiveBotDto> GetActiveBots(int jobInstanceId);
    IEnumerable<ActiveBotDto> GetActiveBots(QueuedJobInstance jobInstance);
    void AssignBotToJobInstance(int jobInstanceId, int botId);
    void TryUpdateBotStatus(int jobInstanceId, int botId, JobInstanceBotStatus status);
    /// <summary>
    /// Returns a JobInstanceWorkItemData for the bot's next work item in that instance.
    /// </summary>
    JobInstanceWorkItemData TryAssignNextWorkToBot(int jobInstanceId, int botId);
    int ActiveJobInstanceCount();
    bool TryCompleteWorkItem(int jobInstanceId, int workItemId);
    void PauseJobInstance(int jobInstanceId);
    QueuedJobInstance StopJobInstance(int jobInstanceId);
    QueuedJobInstance CancelJobInstance(int jobInstanceId);
    /// <summary>
    /// ContinueJobInstance and CompleteJobInstancePostTask both report the instance's resulting
    /// QueuedJobInstanceStatus.
    /// </summary>
    QueuedJobInstanceStatus ContinueJobInstance(int jobInstanceId);
    QueuedJobInstanceStatus CompleteJobInstancePostTask(int jobInstanceId, int botId);
    bool IsReportedStatusTagExpectedForBot(int botId, string statusTag, int jobInstanceId);
    bool CheckStatusTagOnCompletedItem(int botId, string statusTag, string newStatus, int jobInstanceId);
    void RemoveBotCurrentTag(int botId, int jobInstanceId);
    bool IsJobInstanceTracked(int jobInstanceId);
    void RemoveBotFromJobInstance(int botId, int jobInstanceId);
    bool TryRemoveBotFromJobInstanceAllowedBots(int botId, int jobInstanceId);
    int GetBotActiveJobInstanceId(int botId);
    List<QueuedJobInstance> GetBotAllowedJobInstances(int botId);
    bool RemoveBotAndTryCompleteJobInstanceForWhenWorkItemFailed(int botId, int jobInstanceId);
    List<int> GetActiveInstancesForJob(int jobId);
    QueuedJobInstance TryGetJobInstanceById(int jobInstanceId);
    IEnumerable<int> GetRunningBotIds();
}
