/*
 * Filters jobs by whether their Project's IsPublished flag equals the given value.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasPublishedBotflowSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly bool shouldHavePublished;

        public JobHasPublishedBotflowSpecification(bool shouldHavePublished)
        {
            this.shouldHavePublished = shouldHavePublished;
        }

        /// <summary>
        /// Project is read directly, so in-memory evaluation needs each job's Project to be loaded
        /// and non-null.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                job.Project.IsPublished.Equals(shouldHavePublished);
    }
}
