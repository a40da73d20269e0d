using System.Linq;
using FoxCentral.Domain;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.DAL
{
    /// <summary>
    /// Extensions for jobs' queries.
    /// </summary>
    public static class JobsExtensions
    {
        /// <summary>
        /// Extension to include bots in jobs query.
        /// </summary>
        /// <param name="jobs"></param>
        /// <returns></returns>
        public static IQueryable<Job> IncludeBots(this IQueryable<Job> jobs)
        {
            // Bots are reached through the BotJob join rows, so ThenInclude is needed to load the
            // Bot itself; BotMachines load alongside.
            return jobs
                    .Include(x => x.Bots)
                    .ThenInclude(x => x.Bot)
                    .Include(x => x.BotMachines);
        }

        /// <summary>
        /// Extension to include files and file content in jobs query.
        /// </summary>
        /// <param name="jobs"></param>
        /// <returns></returns>
        internal static IQueryable<Job> IncludeFiles(this IQueryable<Job> jobs)
        {
            // Data is included twice because each Include chain can follow only one branch; one
            // loads ColumnOptions, the other DataFile and its Content.
            return jobs.Include(x => x.Project)
               .ThenInclude(x => x.File)
               .Include(x => x.Data)
               .ThenInclude(x => x.ColumnOptions)
               .Include(x => x.Data)
               .ThenInclude(x => x.DataFile)
               .ThenInclude(x => x.Content);
        }

        /// <summary>
        /// Extension to include data and file content in jobs query.
        /// </summary>
        /// <param name="jobs"></param>
        /// <returns></returns>
        public static IQueryable<Job> IncludeDataRows(this IQueryable<Job> jobs)
        {
            // Same as IncludeFiles but without Project and its File.
            return jobs.Include(x => x.Data)
                .ThenInclude(x => x.ColumnOptions)
                .Include(x => x.Data)
                .ThenInclude(x => x.DataFile)
                .ThenInclude(x => x.Content);
        }
    }
}
