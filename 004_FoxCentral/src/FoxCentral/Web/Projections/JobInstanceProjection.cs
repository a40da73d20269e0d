/*
 * Shapes JobInstance entities into DTOs for reading. One helper maps an already loaded instance in
 * memory; three expression trees are meant for LINQ queries, so a single projection returns the
 * instance, its job's bot links and machine names, its events, and its work items with their work
 * events. The paused variant narrows work items to those with no events or whose last event is
 * Paused. The count projection returns the entity with a work-item count and a started flag.
 */
using System.Linq.Expressions;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Mappers;

namespace FoxCentral.Web.Projections
{
    public class JobInstanceProjection
    {
        /// <summary>
        /// Runs in memory, not in a query: it reads jobInstance.Job as loaded and hands it to
        /// JobMapper.MapJobToDto. Input variables, events and work items are not copied.
        /// </summary>
        public static JobInstanceChildDto MapInstanceToChildDto(JobInstance jobInstance)
        {
            return new()
            {
                CreatedTimestamp = jobInstance.CreatedTimestamp,
                Id = jobInstance.Id,
                Job = JobMapper.MapJobToDto(jobInstance.Job),
                JobId = jobInstance.JobId,
            };
        }

        /// <summary>
        /// Full read model of an instance. The parent JobDto carries bot links, the parallel flag
        /// and machine names. Each work item gets a smaller JobDto, built again from the parent
        /// instance's job and without machine names. Every event DTO takes its JobInstanceId from
        /// the parent. Unlike the paused projection, DatasetRowId is not filled here.
        /// </summary>
        public static Expression<Func<JobInstance, JobInstanceParentDto>> JobInstanceParentProjection => jobInstance =>
            new JobInstanceParentDto
            {
                Id = jobInstance.Id,
                CreatedTimestamp = jobInstance.CreatedTimestamp,
                JobId = jobInstance.JobId,
                Job = new JobDto
                {
                    Bots = jobInstance.Job.Bots.
                        Select(botJob => new BotJobDto() { BotId = botJob.BotId, JobId = botJob.JobId }),
                    ParallelJob = jobInstance.Job.ParallelJob,
                    BotMachineNames = jobInstance.Job.BotMachines.
                        Select(bm => bm.MachineName)
                },
                InputVariables = jobInstance.InputVariables,
                JobInstanceEvents = jobInstance.JobInstanceEvents.Select(jobInstanceEvent =>
                    new JobInstanceEventDto
                    {
                        Id = jobInstanceEvent.Id,
                        JobInstanceId = jobInstance.Id,
                        Status = jobInstanceEvent.Status,
                        FoxEvent = new FoxEventDto
                        {
                            Id = jobInstanceEvent.FoxEvent.Id,
                            EventTime = jobInstanceEvent.FoxEvent.EventTime
                        }
                    }),
                IsDeleted = jobInstance.IsDeleted,
                WorkItems = jobInstance.WorkItems.Select(workItem => new WorkItemDto
                {
                    WorkEvents = workItem.WorkEvents.Select(workEvent =>
                        new WorkEventDto
                        {
                            Id = workEvent.Id,
                            BotId = workEvent.BotId,
                            WorkItemId = workEvent.WorkItemId,
                            Status = workEvent.Status,
                            FoxEvent = new FoxEventDto
                            {
                                Id = workEvent.FoxEvent.Id,
                                EventTime = workEvent.FoxEvent.EventTime
                            }
                        }),
                    JobInstance = new JobInstanceChildDto
                    {
                        Id = workItem.JobInstanceId,
                        CreatedTimestamp = workItem.JobInstance.CreatedTimestamp,
                        Job = new JobDto
                        {
                            Bots = jobInstance.Job.Bots.Select(botJob =>
                                new BotJobDto() { BotId = botJob.BotId, JobId = botJob.JobId }),
                            ParallelJob = jobInstance.Job.ParallelJob
                        },
                        JobId = workItem.JobInstance.JobId
                    },
                    JobInstanceId = workItem.JobInstanceId,
                    Id = workItem.Id
                })
            };

        /// <summary>
        /// Same shape as JobInstanceParentProjection, plus each work item's DatasetRowId from
        /// DataFileRowId. It keeps only work items that have no work events or whose newest event
        /// by FoxEvent.EventTime is Paused. For example, another status at 10:00 then Paused at
        /// 10:05 keeps the item; Paused at 10:00 then another status at 10:05 drops it; no events
        /// keeps it. When two events share the newest time, the provider's ordering decides which
        /// one counts. The filter runs on the projected DTOs, so the provider must translate it
        /// within the same query.
        /// </summary>
        public static Expression<Func<JobInstance, JobInstanceParentDto>> PausedJobInstanceParentProjection => jobInstance =>
            new JobInstanceParentDto
            {
                Id = jobInstance.Id,
                CreatedTimestamp = jobInstance.CreatedTimestamp,
                JobId = jobInstance.JobId,
                Job = new JobDto
                {
                    Bots = jobInstance.Job.Bots.
                        Select(botJob => new BotJobDto() { BotId = botJob.BotId, JobId = botJob.JobId }),
                    ParallelJob = jobInstance.Job.ParallelJob,
                    BotMachineNames = jobInstance.Job.BotMachines.
                        Select(bm => bm.MachineName)
                },
                InputVariables = jobInstance.InputVariables,
                JobInstanceEvents = jobInstance.JobInstanceEvents.Select(jobInstanceEvent =>
                    new JobInstanceEventDto
                    {
                        Id = jobInstanceEvent.Id,
                        JobInstanceId = jobInstance.Id,
                        Status = jobInstanceEvent.Status,
                        FoxEvent = new FoxEventDto
                        {
                            Id = jobInstanceEvent.FoxEvent.Id,
                            EventTime = jobInstanceEvent.FoxEvent.EventTime
                        }
                    }),
                IsDeleted = jobInstance.IsDeleted,
                WorkItems = jobInstance.WorkItems
                    .Select(workItem => new WorkItemDto
                {
                    WorkEvents = workItem.WorkEvents.Select(workEvent =>
                        new WorkEventDto
                        {
                            Id = workEvent.Id,
                            BotId = workEvent.BotId,
                            WorkItemId = workEvent.WorkItemId,
                            Status = workEvent.Status,
                            FoxEvent = new FoxEventDto
                            {
                                Id = workEvent.FoxEvent.Id,
                                EventTime = workEvent.FoxEvent.EventTime
                            }
                        }),
                    JobInstance = new JobInstanceChildDto
                    {
                        Id = workItem.JobInstanceId,
                        CreatedTimestamp = workItem.JobInstance.CreatedTimestamp,
                        Job = new JobDto
                        {
                            Bots = jobInstance.Job.Bots.Select(botJob =>
                                new BotJobDto() { BotId = botJob.BotId, JobId = botJob.JobId }),
                            ParallelJob = jobInstance.Job.ParallelJob
                        },
                        JobId = workItem.JobInstance.JobId
                    },
                    JobInstanceId = workItem.JobInstanceId,
                    Id = workItem.Id,
                    DatasetRowId = workItem.DataFileRowId
                    })
                    .Where(workItemDto => !workItemDto.WorkEvents.Any() ||
                        workItemDto.WorkEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).First().Status ==
                                          WorkEventType.Paused)
            };

        /// <summary>
        /// Returns the entity itself with two values computed in the query. WorkItemCount counts
        /// all work items; HasBeenStarted is true once any work item has at least one work event.
        /// For example, three work items where only one has an event give 3 and true; no work items
        /// give 0 and false.
        /// </summary>
        public static Expression<Func<JobInstance, JobInstanceWithWorkItemCountAndHasBeenStarted>>
            JobInstanceWithWorkItemCountAndHasBeenStartedProjection => jobInstance => new JobInstanceWithWorkItemCountAndHasBeenStarted
            {
                Instance = jobInstance,
                WorkItemCount = jobInstance.WorkItems.Count(),
                HasBeenStarted = jobInstance.WorkItems.Any(wi => wi.WorkEvents.Any())
            };
    }
}
