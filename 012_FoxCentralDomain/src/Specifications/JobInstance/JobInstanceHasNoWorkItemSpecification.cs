/*
 * Matches job instances without work items; a null WorkItems collection counts as empty because
 * the null test runs before Any.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceHasNoWorkItemSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (jobInstance) =>
                jobInstance.WorkItems == null || !jobInstance.WorkItems.Any();
    }
}
