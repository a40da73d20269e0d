/*
 * Filters job instances by comparing their HasDataset flag with the given value.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceHasDatasetSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        readonly bool hasDataset;

        public JobInstanceHasDatasetSpecification(bool hasDataset)
        {
            // Both values have a use: true keeps instances with a dataset and false keeps those
            // without one.
            this.hasDataset = hasDataset;
        }

        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (jobInstance) =>
                jobInstance.HasDataset == hasDataset;
    }
}
