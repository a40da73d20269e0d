/*
 * Filters jobs by their CreatedInRazorAndNeedsToBeUpdated flag, keeping those whose flag equals
 * the one given.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobCreatedInRazorAndNeedToBeUpdatedSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly bool isCreatedInRazorAndNeedToBeUpdated;

        public JobCreatedInRazorAndNeedToBeUpdatedSpecification(bool isCreatedInRazorAndNeedToBeUpdated)
        {
            // Both values have a use: true keeps the flagged jobs and false keeps the rest, so one
            // class serves both filters.
            this.isCreatedInRazorAndNeedToBeUpdated = isCreatedInRazorAndNeedToBeUpdated;
        }

        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                job.CreatedInRazorAndNeedsToBeUpdated == isCreatedInRazorAndNeedToBeUpdated;
    }
}
