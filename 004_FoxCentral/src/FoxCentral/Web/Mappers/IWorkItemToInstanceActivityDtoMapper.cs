/*
 * Maps a work item with its events, plus the instance status and the bot's name and status, to an
 * activity row.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers;

public interface IWorkItemToInstanceActivityDtoMapper
{
    InstanceActivityDto Map(WorkItem workItemWithEvents, string instanceStatus, string botName, string botStatus);
}
