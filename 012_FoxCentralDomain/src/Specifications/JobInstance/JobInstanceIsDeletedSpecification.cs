/*
 * Filters job instances by their IsDeleted flag.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceIsDeletedSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        readonly bool isDeleted;

        public JobInstanceIsDeletedSpecification(bool isDeleted)
        {
            // The flag chooses the side: true keeps deleted instances and false keeps live ones,
            // unlike the fixed not-deleted filters.
            this.isDeleted = isDeleted;
        }

        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (jobInstance) =>
                jobInstance.IsDeleted == isDeleted;
    }
}
