/*
 * Matches job instances that have no events, and treats a null JobInstanceEvents collection the
 * same as an empty one.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceHasNoEventsSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (x) => x.JobInstanceEvents == null || !x.JobInstanceEvents.Any();
    }
}
