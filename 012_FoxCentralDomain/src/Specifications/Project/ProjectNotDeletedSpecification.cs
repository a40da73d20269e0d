/*
 * Matches projects whose IsDeleted flag is false, so only projects not marked deleted pass; it
 * takes no parameters.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Project
{
    public class ProjectNotDeletedSpecification : Specification<FoxCentral.Domain.Project>
    {
        public override Expression<Func<FoxCentral.Domain.Project, bool>> ToExpression() =>
            (proj) => !proj.IsDeleted;
    }
}
