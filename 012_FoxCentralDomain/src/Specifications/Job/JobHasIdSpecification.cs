/*
 * Matches jobs whose Id equals a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasIdSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly int id;
        
        public JobHasIdSpecification(int id)
        {
            // Ids of zero or below throw ArgumentOutOfRangeException at construction, before any
            // predicate exists.
            if (id <= 0)
                throw new ArgumentOutOfRangeException(nameof(id));

            this.id = id;
        }

        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                job.Id.Equals(id);
    }
}
