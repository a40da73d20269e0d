/*
 * Filters jobs on whether DataSetId is set, and the flag chooses which test is returned.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasDatasetSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly bool hasDataSet;

        public JobHasDatasetSpecification(bool hasDataSet)
        {
            this.hasDataSet = hasDataSet;
        }

        /// <summary>
        /// The flag picks one of two fixed expressions when the tree is built, so the returned
        /// predicate holds a plain null test and captures no flag.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression()
        {
            if (hasDataSet)
            {
                return job => job.DataSetId != null;
            }
            else
            {
                return job => job.DataSetId == null;
            }
        }
    }
}
