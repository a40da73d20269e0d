/*
 * Builds the detail DTO for one job instance, combining status, errors and the output flag from
 * the instance helper with bot details fetched from the bot service. Map uses the general status
 * logic and may resolve a single work-item bot. MapDatasetInstance uses the dataset status logic,
 * driven by a caller-supplied work-item count and started flag. It never sets a work-item bot and
 * marks when the dataset is being accessed. Bot lookups are asynchronous calls waited on
 * synchronously, one per assigned bot.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Services;

namespace FoxCentral.Web.Mappers
{
    public class JobInstanceToInstanceDetailDtoMapper : IJobInstanceToInstanceDetailDtoMapper
    {
        private readonly IInstanceHelper instanceHelper;
        private readonly IJobBotflowHelper jobBotflowHelper;
        private readonly IBotService botService;

        public JobInstanceToInstanceDetailDtoMapper(IInstanceHelper instanceHelper,
            IJobBotflowHelper jobBotflowHelper,
            IBotService botService)
        {
            this.instanceHelper = instanceHelper ?? throw new ArgumentNullException(nameof(instanceHelper));
            this.jobBotflowHelper = jobBotflowHelper ?? throw new ArgumentNullException(nameof(jobBotflowHelper));
            this.botService = botService ?? throw new ArgumentNullException(nameof(botService));
        }

        public InstanceDetailDto Map(JobInstance instance)
        {
            instance = instance ?? throw new ArgumentNullException(nameof(instance));

            var status = instanceHelper.GetInstanceStatus(instance);

            // Assigned bots are fetched one at a time in collection order; a null JobInstanceBots
            // gives an empty list, not null.
            var bots = new List<RpaBotDto>();
            if (instance.JobInstanceBots != null)
            {
                foreach (var jobInstanceBot in instance.JobInstanceBots)
                {
                    // GetResult blocks the calling thread until the lookup completes and rethrows
                    // its exception directly, not wrapped in an AggregateException.
                    var foxCentralBotDto = botService.GetBotById(jobInstanceBot.BotId).ConfigureAwait(false).GetAwaiter().GetResult();
                    bots.Add(foxCentralBotDto);
                }
            }
            
            // A null, empty or whitespace originator is shown as "Unknown".
            string originator = string.IsNullOrWhiteSpace(instance.Originator) ? "Unknown" : instance.Originator;

            // A blank name falls back to the job's botflow name. The work-item bot is fetched only
            // for an instance without a dataset that has exactly one work item: HasDataset false
            // with a count of 1 fetches that item's bot, while a count of 0 or 2 leaves it null.
            return new InstanceDetailDto
            {
                Id = instance.Id,
                Name = string.IsNullOrWhiteSpace(instance.Name) ? jobBotflowHelper.GetJobBotflowName(instance.Job) : instance.Name,
                DateInitiated = instance.CreatedTimestamp.ToUniversalTime(),
                DateCompleted = instanceHelper.GetInstanceCompletedDate(instance),
                DatePublished = instance.JobPublishedTimestamp?.ToUniversalTime(),
                Status = status.Status,
                Errors = status.Errors,
                HasOutput = status.HasOutput,
                HasDataset = instance.HasDataset,
                WorkItemBot = !instance.HasDataset && instance.WorkItems != null && instance.WorkItems.Count == 1 ? botService.GetBotById(instance.WorkItems.ElementAt(0)?.BotId).ConfigureAwait(false).GetAwaiter().GetResult() : null,
                AssignedBots = bots,
                FailedCount = instance.FailedCount,
                TerminatedCount = instance.TerminatedCount,
                Originator = originator,
            };
        }

        /// <summary>
        /// Dataset variant: status comes from the dataset-specific helper call using the given
        /// count and started flag rather than from the instance alone.
        /// </summary>
        public InstanceDetailDto MapDatasetInstance(JobInstance instance, int workItemCount, bool hasBeenStarted)
        {
            instance = instance ?? throw new ArgumentNullException(nameof(instance));

            // A negative count is rejected; zero is allowed and marks the dataset as being
            // accessed.
            if (workItemCount < 0)
            {
                throw new ArgumentException("Invalid work item count.");
            }

            var status = instanceHelper.GetStatusForDatasetInstance(instance, workItemCount, hasBeenStarted);

            var bots = new List<RpaBotDto>();
            if (instance.JobInstanceBots != null)
            {
                foreach (var jobInstanceBot in instance.JobInstanceBots)
                {
                    var foxCentralBotDto = botService.GetBotById(jobInstanceBot.BotId).ConfigureAwait(false).GetAwaiter().GetResult();
                    bots.Add(foxCentralBotDto);
                }
            }

            string originator = string.IsNullOrWhiteSpace(instance.Originator) ? "Unknown" : instance.Originator;
            
            // AccessingDataset is true only for a count of 0, so 0 work items gives true and 5
            // gives false; WorkItemBot is always null on this path.
            return new InstanceDetailDto
            {
                Id = instance.Id,
                Name = string.IsNullOrWhiteSpace(instance.Name) ? jobBotflowHelper.GetJobBotflowName(instance.Job) : instance.Name,
                DateInitiated = instance.CreatedTimestamp.ToUniversalTime(),
                DateCompleted = instanceHelper.GetInstanceCompletedDate(instance),
                DatePublished = instance.JobPublishedTimestamp?.ToUniversalTime(),
                Status = status.Status,
                Errors = status.Errors,
                HasOutput = status.HasOutput,
                HasDataset = instance.HasDataset,
                WorkItemBot = null,
                AssignedBots = bots,
                FailedCount = instance.FailedCount,
                TerminatedCount = instance.TerminatedCount,
                AccessingDataset = workItemCount == 0,
                Originator = originator,
            };
        }
    }
}
