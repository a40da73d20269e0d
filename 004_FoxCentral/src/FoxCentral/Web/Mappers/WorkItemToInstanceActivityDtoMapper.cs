/*
 * Builds one activity row for a job instance view from a work item and its events. The instance
 * activity helper derives the status, message, and start and completion times from the work item
 * and the instance status. The record number, bot id and work item id come straight from the work
 * item, and the bot name and status are passed through.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers
{
    public class WorkItemToInstanceActivityDtoMapper : IWorkItemToInstanceActivityDtoMapper
    {
        private readonly IInstanceActivityHelper instanceActivityHelper;

        public WorkItemToInstanceActivityDtoMapper(IInstanceActivityHelper instanceActivityHelper)
        {
            this.instanceActivityHelper = instanceActivityHelper ?? throw new ArgumentNullException(nameof(instanceActivityHelper));
        }

        public InstanceActivityDto Map(
            WorkItem workItemWithEvents,
            string instanceStatus,
            string botName,
            string botStatus)
        {
            workItemWithEvents = workItemWithEvents ?? throw new ArgumentNullException(nameof(workItemWithEvents));

            // A whitespace-only status is rejected too, before the helper is called; botName and
            // botStatus are not checked and may be null in the result.
            if (string.IsNullOrWhiteSpace(instanceStatus))
            {
                throw new ArgumentException($"'{nameof(instanceStatus)}' cannot be null or empty", nameof(instanceStatus));
            }

            var workItemData = instanceActivityHelper.GetWorkItemData(workItemWithEvents, instanceStatus);

            return new InstanceActivityDto
            {
                Id = workItemWithEvents.Id,
                RecordNumber = workItemWithEvents.DataFileRowId,
                Status = workItemData.Status,
                Message = workItemData.Message,
                DateInitiated = workItemData.DateInitiated,
                DateCompleted = workItemData.DateCompleted,
                BotId = workItemWithEvents.BotId,
                BotName = botName,
                BotStatus = botStatus
            };
        }
    }
}
