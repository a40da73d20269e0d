/*
 * Matches jobs whose Name equals a given non-blank string exactly.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasNameSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly string name;

        public JobHasNameSpecification(string name)
        {
            // Null, empty and whitespace-only names throw ArgumentOutOfRangeException, so a match
            // never depends on a blank name.
            if (string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
                throw new ArgumentOutOfRangeException(nameof(name));

            this.name = name;
        }

        /// <summary>
        /// Equals is called on job.Name, so in memory the comparison is ordinal and case-sensitive.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
                (job) =>
                        job.Name.Equals(name);
    }
}
