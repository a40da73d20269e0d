/*
 * Expression mapping a JobInstanceEvent onto its DTO: ids, status and the linked FoxEvent's id and
 * time. As an expression tree, a LINQ provider can translate it into a query that selects only
 * these values.
 */
using System.Linq.Expressions;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Projections;

public class JobInstanceEventProjection
{
    public static Expression<Func<JobInstanceEvent, JobInstanceEventDto>> JobInstanceEventDto =>
        jobInstanceEvent => new JobInstanceEventDto
        {
            Id = jobInstanceEvent.Id,
            JobInstanceId = jobInstanceEvent.JobInstanceId,
            FoxEvent = new FoxEventDto
            {
                Id = jobInstanceEvent.FoxEvent.Id,
                EventTime = jobInstanceEvent.FoxEvent.EventTime
            },
            Status = jobInstanceEvent.Status,
        };
}
