using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Domain.Specifications.WorkEvent;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.WorkItem
{
    /// <summary>
    /// A work item is active when it has no events yet, or when its event with the latest EventTime
    /// is Started or Continued.
    /// </summary>
    public class WorkItemIsActiveSpecification : Specification<Domain.WorkItem>
    {
        /// <summary>
        /// Specification to query for active Work Items. An active Work Item is one without any Work Event or the latest Work Event with status Started or Continued.
        /// </summary>
        /// <returns>Expression</returns>
        public override Expression<Func<Domain.WorkItem, bool>> ToExpression()
        {
            // The Any check runs first so First is never called on an empty collection; events
            // with equal times give no fixed order.
            return workItem => !workItem.WorkEvents.Any() || activeWorkEventSpec.IsSatisfiedBy(
                       workItem.WorkEvents.OrderByDescending(workEvent => 
                           workEvent.FoxEvent.EventTime).First());
        }
        private readonly WorkEventHasActiveStatusSpecification activeWorkEventSpec = new WorkEventHasActiveStatusSpecification();
    }
}
