/*
 * Builds the service that creates a Job from the edit form. MapViewModel turns the view model into
 * a Job with its bot links, AddJobToRepo stages it, and CommitJob saves it. UpdateViewModel then
 * copies the Job's Id back, and a post-commit action tells the state manager that a job was added.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.StateManagement;
using FoxCentral.Web.DataServices.Components.SelectLists.Bot;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Entities.Jobs;

public static class JobCreationServiceFactory
{
    public static IEntityCreationService<IJobEditViewModel> Build(
            FoxCentralContext dbContext,
            IStateManagerClient stateTracker) =>
        new EntityCreationService<FoxCentralContext, DbSet<Job>, Job, IJobEditViewModel>(
            dbContext,
            MapViewModel,
            UpdateViewModel,
            AddJobToRepo,
            CommitJob,
            BuildPostCommitActions(stateTracker)
    );

    public static Job MapViewModel(IJobEditViewModel viewModel)
    {
        var newJob = new Job
        {
            Name = viewModel.Name,
            ProjectId = viewModel.BotFlowFileId,
            ParallelJob = viewModel.Parallel,
            DataSetId = viewModel.DataSetId,
            Bots = new List<BotJob>(),
            BotMachines = new List<BotMachine>()
        };
        // Each assigned entry is either a bot reference, which becomes a BotJob, or else a machine
        // name, which becomes a BotMachine; the update mapper uses the same split.
        foreach (var bot in viewModel.AssignedBots)
        {
            if (EnabledBotSelectListServiceFactory.TryExtractBotId(bot, out var botId))
            {
                // The link points at the Job object rather than setting a JobId, because the Job
                // has not been saved yet.
                newJob.Bots.Add(new BotJob { Job = newJob, BotId = botId });
                continue;
            }

            newJob.BotMachines.Add(new BotMachine
            {
                MachineName = EnabledBotSelectListServiceFactory.ExtractMachineName(bot)
            });
        }

        return newJob;
    }

    public static DbSet<Job> AddJobToRepo(IJobsContext ctx, Job job)
    {
        // Adding only the Job is enough, since Entity Framework also adds the new BotJob and
        // BotMachine entries reachable through its collections.
        ctx.Jobs.Add(job);
        return ctx.Jobs;
    }

    /// <summary>
    /// The DbSet argument is not used; the whole context is saved.
    /// </summary>
    public static Task CommitJob(FoxCentralContext ctx, DbSet<Job> dbSet) => ctx.SaveChangesAsync();

    public static void UpdateViewModel(Job entity, IJobEditViewModel viewModel)
    {
        viewModel.JobId = entity.Id;
    }

    public static IEnumerable<Func<IJobEditViewModel, Task>> BuildPostCommitActions(
        IStateManagerClient stateTracker)
    {
        return new List<Func<IJobEditViewModel, Task>>
        {
            async x =>
            {
                await stateTracker.AddJob().UpdateStateAsync();
            }
        };
    }
}
