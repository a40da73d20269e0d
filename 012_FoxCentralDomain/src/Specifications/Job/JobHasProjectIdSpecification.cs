/*
 * Matches jobs whose ProjectId equals a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasProjectIdSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly int projectId;
        
        public JobHasProjectIdSpecification(int projectId)
        {
            // Zero or negative project ids throw ArgumentOutOfRangeException, so the predicate
            // never compares against them.
            if (projectId <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(projectId));
            }

            this.projectId = projectId;
        }

        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                job.ProjectId.Equals(projectId);
    }
}
