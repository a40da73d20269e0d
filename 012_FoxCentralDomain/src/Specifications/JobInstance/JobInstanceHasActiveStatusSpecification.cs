/*
 * Matches job instances that have no events, or whose newest event by FoxEvent.EventTime has
 * status Continued.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceHasActiveStatusSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        /// <summary>
        /// The Any test runs first, so FirstOrDefault only runs on a non-empty list and always
        /// returns an event.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (jobInstance) =>
                !jobInstance.JobInstanceEvents.Any()
                || jobInstance.JobInstanceEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).FirstOrDefault().Status == JobInstanceEventType.Continued;
    }
}
