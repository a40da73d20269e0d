/*
 * Expression mapping a BotEvent entity onto a BotEventDto. As an expression tree, a LINQ provider
 * such as Entity Framework Core can turn it into a query reading only these columns, joining
 * FoxEvent for its id and time.
 */
using System.Linq.Expressions;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Projections
{
    public static class BotEventDtoProjection
    {
        public static Expression<Func<BotEvent, BotEventDto>> BotEvent => botEvent => new BotEventDto
        {
            Id = botEvent.Id,
            BotId = botEvent.BotId,
            FoxEvent = new FoxEventDto
            {
                Id = botEvent.FoxEvent.Id,
                EventTime = botEvent.FoxEvent.EventTime
            },
            JobInstanceId = botEvent.JobInstanceId,
            Status = botEvent.BotEventType,
        };
    }
}
