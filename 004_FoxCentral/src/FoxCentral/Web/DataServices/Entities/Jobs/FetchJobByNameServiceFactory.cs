/*
 * Builds a fetch service that looks up a Job by name and reports only its Id, with -1 meaning that
 * no Job has that name.
 */
using FoxCentral.Domain.Specifications.Job;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Entities.Jobs;

public static class FetchJobByNameServiceFactory
{
    public static IEntityFetchService<string, IJobEditViewModel> Build(FoxCentralContext dbContext) =>
        new EntityFetchService<FoxCentralContext, string, Job, IJobEditViewModel>(
            dbContext,
            FetchJobByName,
            MapJob
        );

    public static async Task<Job?> FetchJobByName(FoxCentralContext ctx, string name)
    {
        var fetchJob = await ctx.Jobs
            .FirstOrDefaultAsync(new JobHasNameSpecification(name));
        return fetchJob;
    }

    public static void MapJob(Job e, IJobEditViewModel m)
    {
        // FetchJobByName returns null when no name matches, and that case is turned into -1 here.
        m.JobId = e == null ? -1 : e.Id;
    }


}
