/*
 * Builds work items for job runs and the in-memory queue records that track them. A job instance
 * gets either one work item without data or one work item per dataset row. A queued job instance
 * starts in Queued status with empty bot and work-item lists, then receives each work item id in
 * the given order, with every entry unassigned. A dataset row can also be checked for a
 * BOT_ERRORMSG record that carries an error.
 */
using FoxCentral.Domain;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Models;
using FoxCentral.Domain.Dtos;
using FoxCentral.Integration.Models;

namespace FoxCentral.Web.Helpers
{
    public class WorkHelper : IWorkHelper
    {
        /// <summary>
        /// A null dataset gives exactly one work item with no data, whereas an empty dataset gives
        /// an empty list.
        /// </summary>
        public IList<WorkItem> BuildWorkItems(JobInstance jobInstance, IEnumerable<IEnumerable<CRecord>>? datasetRecords)
        {
            List<WorkItem> workItems = new List<WorkItem>();
            
            if(datasetRecords == null)
            {
                workItems.Add(BuildWorkItemWithoutData(jobInstance));
            }
            else
            {
                // Row ids are 1-based: the row at index 2 gets DataFileRowId 3. Each row is
                // materialized into an array before its records are attached.
                workItems.AddRange(datasetRecords
                    .Select((dataRow, i) => BuildWorkItemWithData(jobInstance, dataRow.ToArray(), i + 1))
                    .ToList());
            }

            return workItems.ToList();
        }

        /// <summary>
        /// workItemDto.JobInstance and its Job are both dereferenced, so both must be loaded on the
        /// DTO.
        /// </summary>
        public QueuedWorkItem BuildQueuedWorkItem(WorkItemDto workItemDto, HashSet<int> legalBotsHashSet, bool isPaused = false)
            => new QueuedWorkItem
            {
                WorkItemId = workItemDto.Id,
                JobInstanceId = workItemDto.JobInstance.Id,
                WorkItem = workItemDto,
                AllowedBotIds = legalBotsHashSet,
                IsParallel = workItemDto.JobInstance.Job.ParallelJob,
                IsPaused = isPaused
            };

        /// <summary>
        /// Each id is enqueued in the given order and also added to the WorkItems dictionary. A
        /// duplicate id is enqueued first and then makes Dictionary.Add throw.
        /// </summary>
        public QueuedJobInstance BuildAndEnqueueJobInstance(int jobInstanceId, bool isParallel, 
            IEnumerable<int> workItemIds, HashSet<int> legalBotIds, IList<InputVariable> input, int jobId)
        {
            var queuedJobInstance = BuildQueuedJobInstance(jobInstanceId, isParallel, legalBotIds, input, jobId);
            foreach (var workItemId in workItemIds)
            {
                var jobInstanceWorkItemData = BuildWorkItemData(workItemId, jobInstanceId);

                queuedJobInstance.QueuedWorkItems.Enqueue(jobInstanceWorkItemData.WorkItemId);
                queuedJobInstance.WorkItems.Add(workItemId, jobInstanceWorkItemData);
            }

            return queuedJobInstance;
        }

        /// <summary>
        /// Returns false only when the first record keyed exactly "BOT_ERRORMSG" has a non-blank
        /// value, and hands back that text. A null or empty list, no such record, or a null or
        /// whitespace value all pass with an empty message.
        /// </summary>
        public bool ValidateWorkItemDatasetRecord(IEnumerable<CRecord>? records, out string errorMessage)
        {
            errorMessage = string.Empty;

            if (records == null || !records.Any())
                return true;

            CRecord? errorMessageRecord = records.FirstOrDefault(record => record.Key == "BOT_ERRORMSG");

            if (errorMessageRecord != null && errorMessageRecord.Value != null && errorMessageRecord.Value.Value != null && !string.IsNullOrWhiteSpace(errorMessageRecord.Value.Value.ToString()))
            {
                errorMessage = errorMessageRecord.Value.Value.ToString()!;
                return false;
            }

            return true;
        }

        private QueuedJobInstance BuildQueuedJobInstance(int jobInstanceId, bool isParallel, 
            HashSet<int> legalBotIds, IList<InputVariable> input, int jobId)
            => new QueuedJobInstance()
            {
                JobInstanceId = jobInstanceId,
                ActiveBots = new List<JobInstanceBotData>(),
                ActiveWorkItems = new List<int>(),
                AllowedBots = legalBotIds,
                FinishedWorkItems = new List<int>(),
                IsParallel = isParallel,
                QueuedWorkItems = new Queue<int>(),
                Status = QueuedJobInstanceStatus.Queued,
                WorkItems = new Dictionary<int, JobInstanceWorkItemData>(),
                InputVariables = input,
                JobId = jobId
            };

        /// <summary>
        /// Every new entry starts with AssignedToBot set to -1 before any bot takes it.
        /// </summary>
        private JobInstanceWorkItemData BuildWorkItemData(int workItemId, int jobInstanceId)
            => new JobInstanceWorkItemData()
            {
                WorkItemId = workItemId,
                JobInstanceId = jobInstanceId,
                AssignedToBot = -1
            };

        private WorkItem BuildWorkItemWithoutData(JobInstance jobInstance)
            => new WorkItem
            {
                JobInstance = jobInstance,
                WorkEvents = new List<WorkEvent>()
            };

        /// <summary>
        /// The row's records are attached through AddCRecords after the work item is constructed.
        /// </summary>
        private WorkItem BuildWorkItemWithData(JobInstance jobInstance, CRecord[] dataRow, int dataRowId)
        {
            WorkItem workItem = new WorkItem
            {
                JobInstance = jobInstance,
                WorkEvents = new List<WorkEvent>(),
                DataFileRowId = dataRowId
            };

            workItem.AddCRecords(dataRow);
            return workItem;
        }
    }
}
