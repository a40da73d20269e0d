/*
 * Supplies an expression tree that projects a job instance into a failed-retry summary. Because it
 * is an Expression rather than a compiled delegate, a LINQ query provider can translate it as part
 * of a query. Besides the instance's own fields and its job's parallel flag, it picks the newest
 * job instance event and the newest callback event, each as a nested DTO.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using System.Linq.Expressions;

namespace FoxCentral.Web.Mappers
{
    public class JobInstanceFailedRetryMapper
    {
        /// <summary>
        /// Each read of the property builds a new expression tree.
        /// </summary>
        public static Expression<Func<JobInstance, FailedRetryInstanceDto>> FailedRetryProjection
        {
            get
            {
                // Both event collections are projected first and then ordered by the projected
                // FoxEvent.EventTime descending, so FirstOrDefault keeps the newest or gives null
                // for an empty collection; JobInstanceId comes from the parent instance, and the
                // callback's FoxEvent carries only id and time, no message.
                return jobInstance => new FailedRetryInstanceDto
                {
                    Id = jobInstance.Id,
                    CreatedTimestamp = jobInstance.CreatedTimestamp,
                    JobId = jobInstance.JobId,
                    IsDeleted = jobInstance.IsDeleted,
                    NwcCallbackUrl = jobInstance.NwcCallbackUri,
                    NwcCorrelationId = jobInstance.NwcCorrelationId,
                    IsParallel = jobInstance.Job.ParallelJob,
                    MostRecentJobInstanceEvent = jobInstance.JobInstanceEvents.Select(jobInstanceEvent => new JobInstanceEventDto
                    {
                        Id = jobInstanceEvent.Id,
                        FoxEvent = new FoxEventDto
                        {
                            Id = jobInstanceEvent.FoxEvent.Id,
                            EventTime= jobInstanceEvent.FoxEvent.EventTime,
                            Message = jobInstanceEvent.FoxEvent.Message,
                        },
                        JobInstanceId = jobInstance.Id,
                        Status = jobInstanceEvent.Status,
                    }).OrderByDescending(jobInstanceEvent => jobInstanceEvent.FoxEvent.EventTime).FirstOrDefault(),
                    MostRecentCallbackEvent = jobInstance.NwcCallbackEvents.Select(callbackEvent => new NwcCallbackEventDto
                    {
                        Id= callbackEvent.Id,
                        JobInstanceId = jobInstance.Id,
                        WasSuccessful = callbackEvent.WasSuccessful,
                        UserInitiated = callbackEvent.UserInitiated,
                        AttemptNumber= callbackEvent.AttemptNumber,
                        FoxEvent = new FoxEventDto
                        {
                            Id= callbackEvent.FoxEvent.Id,
                            EventTime= callbackEvent.FoxEvent.EventTime,
                        },
                    }).OrderByDescending(callbackEvent => callbackEvent.FoxEvent.EventTime).FirstOrDefault(),
                };
            }
        }
    }
}
