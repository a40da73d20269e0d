/*
 * Matches projects whose UserId equals a given user id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Project
{
    public class ProjectHasUserIdSpecification : Specification<FoxCentral.Domain.Project>
    {
        readonly int userId;

        public ProjectHasUserIdSpecification(int userId)
        {
            // No range check is made, unlike the id filters elsewhere here, so zero or negative
            // ids are compared as given.
            this.userId = userId;
        }

        public override Expression<Func<FoxCentral.Domain.Project, bool>> ToExpression() =>
            (proj) => proj.UserId == userId;
    }
}
