/*
 * Eager-loads each schedule's job, that job's data entries, their data file and the file's content
 * as part of the same query, and as an internal helper it can be called only within this assembly.
 */
using Microsoft.EntityFrameworkCore;
using FoxCentral.Domain;
using System.Linq;

namespace FoxCentral.Infrastructure.Extensions
{
    internal static class ScheduleExtensions
    {
        internal static IQueryable<Schedule> IncludeJobsWithDataRows(this IQueryable<Schedule> schedules)
        {
            return schedules.Include(s => s.Job)
                            .ThenInclude(j => j.Data)
                            .ThenInclude(d => d.DataFile)
                            .ThenInclude(x => x.Content);
        }
    }
}
