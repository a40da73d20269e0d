/*
 * Builds a filter expression for work events whose work item belongs to the given job instance and
 * whose status is Failed, Stopped or Terminated. Any other status, such as Started, is excluded.
 * Because it returns an expression tree, a LINQ provider can translate it into a query.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.WorkEvent
{
    public class UnsuccessfulWorkEventOnJobInstanceSpecification : Specification<Domain.WorkEvent>
    {
        private readonly int jobInstanceId;

        public UnsuccessfulWorkEventOnJobInstanceSpecification(int jobInstanceId)
        {
            this.jobInstanceId = jobInstanceId;
        }
        public override Expression<Func<Domain.WorkEvent, bool>> ToExpression()
        {
            return workEvent => workEvent.WorkItem.JobInstanceId == jobInstanceId &&
                                        (workEvent.Status == WorkEventType.Failed ||
                                         workEvent.Status == WorkEventType.Stopped ||
                                         workEvent.Status == WorkEventType.Terminated);
        }
    }
}
