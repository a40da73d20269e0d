/*
 * Holds an expression that shapes a bot and its latest task-related event into a BotDto. Because
 * it is an Expression rather than a delegate, an IQueryable provider can translate it into its
 * query.
 */
using System.Linq.Expressions;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Projections;
public class BotActivityProjection
{
    /// <summary>
    /// Events are sorted newest first, filtered to the seven task, script and disconnect types, and
    /// cut to at most one by Take(1), so BotEvents holds only the bot's most recent such event or
    /// is empty.
    /// </summary>
    public static Expression<Func<Bot, BotDto>> BotsPrePostTaskActivityProjection => bot =>
        new BotDto
        {
            Id = bot.Id,
            UserName = bot.UserName,
            MachineName = bot.MachineName,
            BotEvents = bot.BotEvents
                .Select(botEvent => new BotEventDto
                {
                    Id = botEvent.Id,
                    BotId = botEvent.BotId,
                    FoxEvent = new FoxEventDto
                    {
                        Id = botEvent.FoxEvent.Id,
                        EventTime = botEvent.FoxEvent.EventTime
                    },
                    JobInstanceId = botEvent.JobInstanceId,
                    Status = botEvent.BotEventType
                })
                .OrderByDescending(botEvent => botEvent.FoxEvent.EventTime)
                .Where(botEvent =>
                    botEvent.Status == BotEventTypes.BotFinishedTask || botEvent.Status == BotEventTypes.BotFailedTask ||
                    botEvent.Status == BotEventTypes.BotDisconnected || botEvent.Status == BotEventTypes.BotPostTask ||
                    botEvent.Status == BotEventTypes.BotPreTask || botEvent.Status == BotEventTypes.TaskScriptStarted ||
                    botEvent.Status == BotEventTypes.TaskScriptFinished)
                .Take(1)
        };
}
