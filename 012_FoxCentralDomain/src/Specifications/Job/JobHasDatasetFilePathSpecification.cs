/*
 * Filters jobs on whether DatasetFilePath holds non-whitespace text.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasDatasetFilePathSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly bool shouldHaveDataset;

        public JobHasDatasetFilePathSpecification(bool shouldHaveDataset)
        {
            this.shouldHaveDataset = shouldHaveDataset;
        }

        /// <summary>
        /// The blank test is inverted by comparing it with the flag: with true, "data.csv" gives
        /// false != true, a match, while "  " gives true != true, no match.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                string.IsNullOrWhiteSpace(job.DatasetFilePath) != shouldHaveDataset;
    }
}
