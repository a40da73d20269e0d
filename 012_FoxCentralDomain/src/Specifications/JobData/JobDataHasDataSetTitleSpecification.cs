/*
 * Matches job data whose DataSetTitle equals a given non-blank title exactly.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobData
{
    public class JobDataHasDataSetTitleSpecification : Specification<FoxCentral.Domain.JobData>
    {
        readonly string title;
        
        public JobDataHasDataSetTitleSpecification(string title)
        {
            // Null, empty and whitespace-only titles all throw ArgumentOutOfRangeException.
            if (string.IsNullOrEmpty(title) || string.IsNullOrWhiteSpace(title))
                throw new ArgumentOutOfRangeException(nameof(title));

            this.title = title;
        }

        /// <summary>
        /// Equals is used with no culture or case option, so in memory the comparison is ordinal
        /// and case-sensitive.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.JobData, bool>> ToExpression() =>
            (jobData) =>
                jobData.DataSetTitle.Equals(title);
    }
}
