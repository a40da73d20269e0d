/*
 * Matches projects whose Id is not in a given set of project ids.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Project
{
    public class ProjectHasNoAssociatedJobSpecification : Specification<FoxCentral.Domain.Project>
    {
        readonly HashSet<int> jobProjectIds;

        public ProjectHasNoAssociatedJobSpecification(HashSet<int> jobProjectIds)
        {
            // Null throws ArgumentNullException, and an empty set makes every project match.
            this.jobProjectIds = jobProjectIds ?? throw new ArgumentNullException(nameof(jobProjectIds));
        }

        /// <summary>
        /// The set is stored by reference and not copied, so changes the caller makes to it later
        /// are visible here.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Project, bool>> ToExpression() =>
            (proj) =>
                !jobProjectIds.Contains(proj.Id);
    }
}
