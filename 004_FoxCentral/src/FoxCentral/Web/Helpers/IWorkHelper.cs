/*
 * Builds work items and their queued forms for a job instance, enqueues instances with their
 * allowed bots and inputs, and validates a work item's dataset record.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Integration.Models;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Models;

namespace FoxCentral.Web.Helpers;

public interface IWorkHelper
{
    /// <summary>
    /// datasetRecords may be omitted and defaults to null.
    /// </summary>
    IList<WorkItem> BuildWorkItems(JobInstance jobInstance, IEnumerable<IEnumerable<CRecord>> datasetRecords = null);
    QueuedWorkItem BuildQueuedWorkItem(WorkItemDto workItemDto, HashSet<int> legalBotsHashSet, bool isPaused = false);
    QueuedJobInstance BuildAndEnqueueJobInstance(int jobInstanceId, bool isParallel, IEnumerable<int> workItemIds,
        HashSet<int> legalBotIds, IList<InputVariable> input, int jobId);
    bool ValidateWorkItemDatasetRecord(IEnumerable<CRecord> records, out string errorMessage);
}
