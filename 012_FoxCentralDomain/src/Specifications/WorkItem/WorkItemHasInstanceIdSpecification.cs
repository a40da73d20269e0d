using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.WorkItem
{
    /// <summary>
    /// Matches all work items on one job instance.
    /// </summary>
    public class WorkItemHasInstanceIdSpecification : Specification<Domain.WorkItem>
    {
        private readonly int instanceId;

        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="instanceId"> Id of Instance</param>
        public WorkItemHasInstanceIdSpecification(int instanceId)
        {
            // Ids of zero or below throw here instead of silently matching nothing.
            if (instanceId <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(instanceId));
            }

            this.instanceId = instanceId;
        }

        /// <summary>
        /// Specification to query for Work Items with the given instance id.
        /// </summary>
        /// <returns>Expression</returns>
        public override Expression<Func<Domain.WorkItem, bool>> ToExpression()
        {
            return WorkItem => WorkItem.JobInstanceId.Equals(this.instanceId);
        }
    }
}
