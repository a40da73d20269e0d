/*
 * Helpers for job scheduling and job instances. They decide which schedules should have fired
 * since a check time, create job instances and work events, judge active, paused and canceled
 * states, build result data, and format instance status and completion text.
 */
using FoxCentral.Domain;
using FoxCentral.Integration.Models;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Helpers;

public interface IJobHelper
{
    bool ShouldHaveFired(Schedule schedule, DateTimeOffset lastCheckTime);
    IEnumerable<Job> GetJobsToInstance(IEnumerable<Schedule> schedules, DateTimeOffset lastCheckTime);
    JobInstance CreateJobInstance(Job job, string callbackUri, string correlationId,
        IEnumerable<InputVariable> inputVariables, IEnumerable<int> allowedBotIds, bool hasDataset, string originator);
    bool HasActiveWorkItems(JobInstance instance);
    /// <summary>
    /// message and resultData are optional and default to null.
    /// </summary>
    WorkEvent CreateWorkEvent(int botId, int workItemId, WorkEventType status, string message = null,
        ResultData? resultData = null);
    bool IsActiveWorkItem(WorkItem workItemWithWorkEvents);
    IEnumerable<EnabledBotDto> ExtractBotDtos(IEnumerable<Bot> bots);
    /// <summary>
    /// resultRecords is optional and defaults to null.
    /// </summary>
    ResultData BuildResultData(int botId, int workItemId, int jobInstanceId,
        IEnumerable<CRecord>? resultRecords = null);
    bool IsPaused(JobInstance jobInstance);
    bool IsCanceled(JobInstance jobInstance);
    JobInstanceViewData GetInstanceViewData(JobInstance instance);
    JobInstance GetLastJobInstance(Job job);
    string GetLastJobInstanceStatus(Job job);
    string GetJobInstanceStatusStyle(string jobInstanceStatus);
    string GetCompletionDateDisplay(JobInstance instanceWithEvents);
    int? GetDatasetRowId(IEnumerable<CRecord> resultRecords);
    /// <summary>
    /// Sets fields on the given result records from the status and the bot's error message.
    /// </summary>
    void SetCRecordFields(IEnumerable<CRecord> resultRecords, WorkEventType status, string botErrorMessage);
}
