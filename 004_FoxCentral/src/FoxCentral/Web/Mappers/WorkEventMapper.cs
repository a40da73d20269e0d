/*
 * Copies a work event's bot, status and work item references into a WorkEventDto; WorkItemMapper
 * uses it for each event of a work item.
 */
using System.Linq.Expressions;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain;

namespace FoxCentral.Web.Mappers;

public class WorkEventMapper
{
    public static WorkEventDto MapWorkEventToDto(WorkEvent workEvent)
    {
        return new WorkEventDto
        {
            BotId = workEvent.BotId,
            Id = workEvent.Id,
            Status = workEvent.Status,
            WorkItemId = workEvent.WorkItemId
        };
    }
}
