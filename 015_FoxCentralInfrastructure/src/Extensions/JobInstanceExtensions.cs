/*
 * Adds Entity Framework Core eager-loading chains to JobInstance queries, so that related bots,
 * work items and their events are loaded with the query instead of being left unloaded.
 */
using Microsoft.EntityFrameworkCore;
using FoxCentral.Domain;
using System.Linq;

namespace FoxCentral.Infrastructure.Extensions
{
    public static class JobInstanceExtensions
    {
        /// <summary>
        /// Loads the job, its bot links, each bot, that bot's work events and each event's
        /// FoxEvent, with every ThenInclude continuing from the previous navigation.
        /// </summary>
        public static IQueryable<JobInstance> IncludeBotsWithEvents(this IQueryable<JobInstance> jobInstances)
        {
            return jobInstances
                .Include(jobInstance => jobInstance.Job)
                .ThenInclude(job => job.Bots)
                .ThenInclude(botJobs => botJobs.Bot)
                .ThenInclude(bot => bot.WorkEvents)
                .ThenInclude(workEvent => workEvent.FoxEvent);
        }

        public static IQueryable<JobInstance> IncludeWorkItemsWithEvents(this IQueryable<JobInstance> jobInstances)
        {
            return jobInstances
                .Include(jobInstance => jobInstance.WorkItems)
                .ThenInclude(workItem => workItem.WorkEvents)
                .ThenInclude(workEvent => workEvent.FoxEvent);
        }
    }
}
