/*
 * Supplies an expression that projects a bot event into its display view model, flattening fields
 * from the job instance, its job, the bot and the underlying event into one flat object.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Domain;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class BotEventDisplayMapper
    {
        /// <summary>
        /// An expression tree rather than a compiled delegate, so it can be passed to an IQueryable
        /// Select and translated by the query provider instead of loading whole entities.
        /// </summary>
        public static Expression<Func<BotEvent, BotEventViewModel>> BotEventProjection
        {
            get
            {
                return botEvent => new BotEventViewModel
                {
                    Id = botEvent.Id,
                    BotEventType = botEvent.BotEventType,
                    JobName = botEvent.JobInstance.Job.Name,
                    JobInstanceCreatedTime = botEvent.JobInstance.CreatedTimestamp,
                    BotUserName = botEvent.Bot.UserName,
                    BotMachineName = botEvent.Bot.MachineName,
                    Message = botEvent.FoxEvent.Message,
                    EventTime = botEvent.FoxEvent.EventTime
                };
            }
        }
    }
}
