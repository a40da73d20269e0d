/*
 * Matches projects whose Id equals a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Project
{
    public class ProjectHasIdSpecification : Specification<FoxCentral.Domain.Project>
    {
        readonly int id;
        
        public ProjectHasIdSpecification(int id)
        {
            // Ids of zero or below throw ArgumentOutOfRangeException, so the predicate is only
            // built for positive ids.
            if (id <= 0)
                throw new ArgumentOutOfRangeException(nameof(id));

            this.id = id;
        }

        public override Expression<Func<FoxCentral.Domain.Project, bool>> ToExpression() =>
            (proj) =>
                proj.Id.Equals(id);
    }
}
