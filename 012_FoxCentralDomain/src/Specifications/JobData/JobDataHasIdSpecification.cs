/*
 * Matches job data whose Id equals a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobData
{
    public class JobDataHasIdSpecification : Specification<FoxCentral.Domain.JobData>
    {
        readonly int id;
        
        public JobDataHasIdSpecification(int id)
        {
            // Ids of zero or below throw ArgumentOutOfRangeException, so the predicate is only
            // built for positive ids.
            if (id <= 0)
                throw new ArgumentOutOfRangeException(nameof(id));

            this.id = id;
        }

        public override Expression<Func<FoxCentral.Domain.JobData, bool>> ToExpression() =>
            (dataSet) =>
                dataSet.Id.Equals(id);
    }
}
