/*
 * Contract for the coordinator that drives job execution. It creates and queues job instances,
 * hands work to bots, and records work items as finished, skipped, failed, paused or resumed. It
 * also moves instances and bots through pause, continue, termination, error and reset. Every
 * member returns a Task except UpdateLocalBotStatus.
 */
using FoxCentral.Domain;
using FoxCentral.Integration.Models;
using FoxCentral.Web.Constants;

namespace FoxCentral.Web.Coordinators;

public interface IWorkCoordinator
{
    Task PopulateWorkItemQueueAsync();
    Task PopulatePausedJobInstanceWorkItemsQueueAsync();
    Task InstanceActivePendingJobs(DateTimeOffset lastRunTime);
    /// <summary>
    /// There are three overloads. One takes no inputs, one takes raw input arguments plus a
    /// callback URI and a correlation id, and one takes typed input variables. In the two that
    /// accept botId it defaults to -1.
    /// </summary>
    Task<int> CreateAndInstanceJob(int jobId, string originator, int botId = -1);
    Task<int> CreateAndInstanceJob(int jobId, Dictionary<string, object> inputArguments, string callbackUri,
        string correlationId, string originator);
    Task<int> CreateAndInstanceJob(int jobId, IEnumerable<InputVariable> inputVariables, string originator,
        int botId = -1);
    Task TerminateJobInstanceAsync(int jobInstanceId);
    Task FinishJobInstanceEarlyAsync(int jobInstanceId);
    Task ContinueJobInstanceAsync(int jobInstanceId);
    Task PauseJobInstanceAsync(int jobInstanceId);
    Task<bool> TerminateOutOfSyncJobAsync(int jobInstanceId);
    /// <summary>
    /// records may be omitted and defaults to null.
    /// </summary>
    Task FinishWorkItemAsync(int botId, int workItemId, int jobInstanceId, WorkEventType status, string message,
        IEnumerable<CRecord>? records = null);
    Task<bool> IsBotValidTargetForAssignment(int botId);
    Task FinishJobInstancePreTask(int jobInstanceId, int botId);
    Task ReconcileBotStateOnReconnect(Bot reconnectedBot);
    Task SetBotToErrorState(int botId);
    Task ResetBotTrackingState(int botId);
    Task SendBotEvent(int jobInstanceId, int botId, BotEventType triggeringEventType, string message);
    Task AssignBotToJobInstance(int botId);
    Task AssignNextWorkToBot(int jobInstanceId, int botId);
    /// <summary>
    /// The only synchronous member; it changes the bot's tracked status without awaiting anything.
    /// </summary>
    void UpdateLocalBotStatus(int jobInstanceId, int botId, JobInstanceBotStatus status);
    Task FinishJobInstancePostTask(int jobInstanceId, int botId);
    /// <summary>
    /// This overload also takes the output variables.
    /// </summary>
    Task FinishJobInstancePostTask(int jobInstanceId, int botId, IList<OutputVariable> outputVariables);
    Task DisableBot(int botId);
    Task CompleteBotReset(int botId);
    Task HandleExternalStatusUpdate(int botId, BotStatusUpdate externalStatus);
    Task ResetBotTrackingStateForWhenWorkItemFailed(int botId);
    Task PauseWorkItemFromBotAsync(int workItemId, int botId);
    Task ResumeWorkItemFromBotAsync(int workItemId, int botId);
    Task SkipWorkItemAsync(int workItemId, int botId, IEnumerable<CRecord> records);
    Task HandleWorkItemErrorAsync(int workItemId, int botId, string errorMessage, IEnumerable<CRecord> records);
    Task IncrementFailedCount(int instanceId);
    Task IncrementTerminatedCount(int instanceId);
    Task QueueDatasetInstancesAsync();
    Task SetTerminatedCountWhenTerminatingInstance(int instanceId);
}
