/*
 * Matches job instances that hold at least one work item satisfying WorkItemIsActiveSpecification.
 */
using System.Linq.Expressions;
using FoxCentral.Domain.Specifications.WorkItem;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceHasActiveWorkItemsSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        /// <summary>
        /// One nested specification is created for each instance of this class and reused by every
        /// ToExpression call.
        /// </summary>
        readonly WorkItemIsActiveSpecification activeWorkItemSpec = new WorkItemIsActiveSpecification();

        /// <summary>
        /// AsQueryable lets Any take the nested expression tree directly; an empty WorkItems list
        /// gives false.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (jobInstance) =>
                jobInstance.WorkItems.AsQueryable().Any(activeWorkItemSpec.ToExpression());
    }
}
