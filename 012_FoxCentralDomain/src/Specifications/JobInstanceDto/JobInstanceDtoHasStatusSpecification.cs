/*
 * Matches parent job-instance DTOs whose most recent event by FoxEvent.EventTime has a given
 * status.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Domain.Dtos;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstanceDto
{
    public class JobInstanceDtoHasStatusSpecification : Specification<FoxCentral.Domain.Dtos.JobInstanceParentDto>
    {
        readonly JobInstanceEventType targetStatus;
        
        public JobInstanceDtoHasStatusSpecification(JobInstanceEventType targetStatus)
        {
            // Any JobInstanceEventType value is accepted, and no range check is made.
            this.targetStatus = targetStatus;
        }

        /// <summary>
        /// Instances with no events never match, and the Any guard means FirstOrDefault always
        /// returns an event; for events at times 1, 3 and 2, the event at time 3 decides.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Dtos.JobInstanceParentDto, bool>> ToExpression() =>
            (jobInstance) =>
                jobInstance.JobInstanceEvents.Any()
                && jobInstance.JobInstanceEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).FirstOrDefault().Status == targetStatus;
    }
}
