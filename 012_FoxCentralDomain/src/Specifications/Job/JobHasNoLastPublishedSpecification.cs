/*
 * Matches jobs whose Project exists but has no LastPublished value, so a job without a Project is
 * not matched.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasNoLastPublishedSpecification : Specification<FoxCentral.Domain.Job>
    {
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                job.Project != null && job.Project.LastPublished == null;
    }
}
