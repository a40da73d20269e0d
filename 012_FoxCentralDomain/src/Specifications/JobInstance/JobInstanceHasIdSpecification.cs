/*
 * Matches job instances whose Id equals a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceHasIdSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        readonly int id;
        
        public JobInstanceHasIdSpecification(int id)
        {
            // Zero or negative ids throw ArgumentOutOfRangeException at construction, so the
            // stored id is always positive.
            if (id <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(id));
            }

            this.id = id;
        }

        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (jobInstance) =>
                jobInstance.Id.Equals(id);
    }
}
