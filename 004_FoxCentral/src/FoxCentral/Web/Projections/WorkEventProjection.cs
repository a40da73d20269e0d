/*
 * Expression mapping a WorkEvent onto a WorkEventDto: its id, bot, work item, status and the
 * linked FoxEvent's id and time, in a form a LINQ provider can translate.
 */
using System.Linq.Expressions;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Projections
{
    public class WorkEventProjection
    {
        public static Expression<Func<WorkEvent, WorkEventDto>> WorkEventDto => workEvent =>
            new WorkEventDto
            {
                Id = workEvent.Id,
                BotId = workEvent.BotId,
                FoxEvent = new FoxEventDto
                {
                    Id = workEvent.FoxEvent.Id,
                    EventTime = workEvent.FoxEvent.EventTime
                },
                WorkItemId = workEvent.WorkItemId,
                Status = workEvent.Status
            };
    }
}
