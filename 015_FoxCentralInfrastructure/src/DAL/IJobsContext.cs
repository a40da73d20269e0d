/*
 * Exposes the Jobs set so code can query jobs without depending on the full database context.
 */
using FoxCentral.Domain;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.DAL;

public interface IJobsContext
{
    DbSet<Job> Jobs { get; }
}
