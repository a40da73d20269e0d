/*
 * Matches jobs whose IsDeleted flag is false, keeping only jobs not marked deleted, and takes no
 * parameters.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobIsNotDeletedSpecification : Specification<FoxCentral.Domain.Job>
    {
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                !job.IsDeleted;
    }
}
