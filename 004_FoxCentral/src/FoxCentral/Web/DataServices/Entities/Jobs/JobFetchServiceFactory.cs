/*
 * Builds a fetch service that loads a Job by Id with its bot links and machine names, then fills
 * the edit view model with the values the creation and update mappers read back.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.DataServices.Components.SelectLists.Bot;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Entities.Jobs;

public static class JobFetchServiceFactory
{
    public static IEntityFetchService<int, IJobEditViewModel> Build(FoxCentralContext dbContext) =>
        new EntityFetchService<FoxCentralContext, int, Job, IJobEditViewModel>(
            dbContext,
            FetchJob,
            MapJob
        );

    public static async Task<Job?> FetchJob(FoxCentralContext ctx, int key)
    {
        var fetched = await ctx.Jobs
            .Include(x => x.Bots)
            .ThenInclude(botJob => botJob.Bot)
            .Include(j => j.BotMachines)
            .FirstOrDefaultAsync(x => x.Id == key);
        return fetched;
    }

    public static void MapJob(Job e, IJobEditViewModel m)
    {
        m.JobId = e.Id;
        m.Name = e.Name;
        // A Job with no data set shows -1, the value that the update mapper turns back into null.
        m.DataSetId = e.DataSetId ?? -1;
        m.Parallel = e.ParallelJob;
        m.BotFlowFileId = e.ProjectId;
        var assignedBots = e.Bots?.Select(x => EnabledBotSelectListServiceFactory.BuildSelectItemValue(x.Bot))
            .ToArray() ?? Array.Empty<string>();
        var assignedMachineBots =
            e.BotMachines?.Select(x => EnabledBotSelectListServiceFactory.BuildMachineBotSelectItemValue(x.MachineName))
                .ToArray() ?? Array.Empty<string>();
        // Machine entries come first, then bots. Both are select-item values built by
        // EnabledBotSelectListServiceFactory, whose extract methods the create and update mappers
        // use to split them again.
        m.AssignedBots = assignedMachineBots.Concat(assignedBots).ToList();
    }
}
