using Quartz;
using Quartz.Spi;
using System.Threading;
using System.Threading.Tasks;
using System.Collections.Generic;
using FoxCentral.Web.Factories;
using Microsoft.Extensions.Hosting;

namespace FoxCentral.Web.BackgroundServices;

/// <summary>
/// Registers each JobSchedule with Quartz as one job plus one cron trigger, then starts the
/// scheduler.
/// </summary>
public class SystemJobsHostedService : IHostedService
{
    private readonly ISchedulerFactory schedulerFactory;
    private readonly IJobFactory jobFactory;
    private readonly IEnumerable<JobSchedule> jobSchedules;

    public SystemJobsHostedService(
        ISchedulerFactory schedulerFactory,
        IJobFactory jobFactory,
        IEnumerable<JobSchedule> jobSchedules)
    {
        this.schedulerFactory = schedulerFactory;
        this.jobSchedules = jobSchedules;
        this.jobFactory = jobFactory;
    }
    
    private IScheduler Scheduler { get; set; }

    public async Task StartAsync(CancellationToken cancellationToken)
    {
        Scheduler = await schedulerFactory.GetScheduler(cancellationToken);
        // Set before scheduling so Quartz builds job instances through the injected factory rather
        // than its default one.
        Scheduler.JobFactory = jobFactory;

        foreach (var schedule in jobSchedules)
        {
            var jobDetail = CreateJob(schedule);
            var trigger = CreateTrigger(schedule);

            // Identities come from the job type's full name, so two schedules for the same job
            // type collide and Quartz rejects the second.
            await Scheduler.ScheduleJob(jobDetail, trigger, cancellationToken);
        }

        // Started only after every job is registered, so no trigger fires against a half-built
        // schedule.
        await Scheduler.Start(cancellationToken);
    }

    public async Task StopAsync(CancellationToken cancellationToken)
    {
        // Null when StartAsync never got a scheduler, in which case there is nothing to shut down.
        if (Scheduler != null)
        {
            await Scheduler.Shutdown(cancellationToken);
        }
    }

    // this is the actual job that will be trigged it is constructed using the
    // interface we setup initally, the triggers do not instantiate the job
    // itself but use a job factory. We will register a custom job factory
    // with the DI container so it can handle constructing the jobs.
    private static IJobDetail CreateJob(JobSchedule schedule)
    {
        var jobType = schedule.JobType;
        return JobBuilder
            .Create(jobType)
            .WithIdentity(jobType.FullName)
            .WithDescription(jobType.Name)
            .Build();
    }

    private static ITrigger CreateTrigger(JobSchedule schedule)
    {
        return TriggerBuilder
            .Create()
            .WithIdentity($"{schedule.JobType.FullName}.trigger")
            .WithCronSchedule(schedule.CronExpression)
            .WithDescription(schedule.CronExpression)
            .Build();
    }
}
