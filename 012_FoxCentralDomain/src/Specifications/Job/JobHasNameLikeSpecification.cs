/*
 * Matches jobs whose Name contains a given substring.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasNameLikeSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly string name;

        public JobHasNameLikeSpecification(string name)
        {
            // Null, empty and whitespace-only names all throw ArgumentOutOfRangeException, null
            // included.
            if (string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
                throw new ArgumentOutOfRangeException(nameof(name));

            this.name = name;
        }

        /// <summary>
        /// When run in memory, string.Contains is ordinal and case-sensitive, so the name "Run"
        /// matches "Nightly Run" but not "nightly run".
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
                (job) =>
                        job.Name.Contains(name);
    }
}
