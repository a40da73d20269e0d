/*
 * Matches work events whose status is Started or Continued, which are the statuses
 * WorkItemIsActiveSpecification treats as active in a work item's latest event.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.WorkEvent
{
    public class WorkEventHasActiveStatusSpecification : Specification<global::FoxCentral.Domain.WorkEvent>
    {
        public override Expression<Func<global::FoxCentral.Domain.WorkEvent, bool>> ToExpression()
        {
            return workEvent => workEvent.Status == global::FoxCentral.Domain.WorkEventType.Started || workEvent.Status == global::FoxCentral.Domain.WorkEventType.Continued;
        }
    }
}
