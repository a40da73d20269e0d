/*
 * Builds the service that applies the edit form to a stored Job. GetJobAsync loads the Job with
 * its bot links, MapToEntity copies the scalar fields and reconciles those links against the form,
 * and SaveChangesAsync saves the context.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.DataServices.Components.SelectLists.Bot;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Entities.Jobs;

public static class JobUpdateServiceFactory
{
    public static IEntityUpdateService<IJobEditViewModel> Build(FoxCentralContext ctx) =>
        new EntityUpdateService<FoxCentralContext, Job, IJobEditViewModel>(
            ctx,
            GetJobAsync,
            MapToEntity,
            SaveChangesAsync
        );

    public static Task<Job?> GetJobAsync(FoxCentralContext ctx, IJobEditViewModel model)
    {
        // Bots and BotMachines are included so that MapToEntity compares the form against the
        // links that are already stored.
        return ctx.Jobs
            .Include(x => x.Bots)
            .ThenInclude(botJob => botJob.Bot)
            .Include(j => j.BotMachines)
            .FirstOrDefaultAsync(x => x.Id == model.JobId);
    }

    public static void MapToEntity(IJobEditViewModel model, Job job)
    {
        job.Name = model.Name;
        // A value of -1 means no botflow was chosen, and a Job requires one, so the mapping stops
        // with an exception.
        if (model.BotFlowFileId != -1)
        {
            job.ProjectId = model.BotFlowFileId;
        }
        else
        {
            throw new InvalidOperationException("A Job must have a linked botflow.");
        }

        // A value of -1 means no data set, which is stored as null.
        if (model.DataSetId != -1)
        {
            job.DataSetId = model.DataSetId;
        }
        else
        {
            job.DataSetId = null;
        }

        job.ParallelJob = model.Parallel;

        // Builds sets of the current bot ids and machine names to compare against what the form
        // submitted.
        var bots = job.Bots.Select(x => x.BotId).ToHashSet();
        var machineBots = job.BotMachines.Select(x => x.MachineName).ToHashSet();
        var assignedBotIds = new List<int>();
        var assignedMachineBots = new List<string>();
        foreach (var assignedBot in model.AssignedBots)
        {
            if (EnabledBotSelectListServiceFactory.TryExtractBotId(assignedBot, out var botId))
            {
                assignedBotIds.Add(botId);
                continue;
            }

            assignedMachineBots.Add(EnabledBotSelectListServiceFactory.ExtractMachineName(assignedBot));
        }

        // Example: with stored bots {1,2} and a submitted list of [2,3], bot 1 is removed, bot 3
        // is added, and the link to bot 2 is left untouched. Machine names follow the same rule,
        // and a duplicate entry in the form adds only one link.
        var botIdsToRemove = bots.Except(assignedBotIds).ToHashSet();
        job.Bots.RemoveAll(x => botIdsToRemove.Contains(x.BotId));

        var machineBotsToRemove = machineBots.Except(assignedMachineBots).ToHashSet();
        job.BotMachines.RemoveAll(x => machineBotsToRemove.Contains(x.MachineName));

        var botIdsToAdd = assignedBotIds.Except(bots).ToHashSet();
        // New links take the existing Job's Id directly, because this Job is already stored.
        job.Bots.AddRange(botIdsToAdd.Select(x => new BotJob { JobId = job.Id, BotId = x }));

        var machineBotsToAdd = assignedMachineBots.Except(machineBots).ToHashSet();
        job.BotMachines.AddRange(machineBotsToAdd.Select(x => new BotMachine { MachineName = x }));
    }

    public static Task SaveChangesAsync(FoxCentralContext context)
    {
        return context.SaveChangesAsync();
    }
}
