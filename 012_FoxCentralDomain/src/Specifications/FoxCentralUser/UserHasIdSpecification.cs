/*
 * Builds an expression-tree predicate that matches users whose Id equals a value fixed at
 * construction.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.FoxCentralUser
{
    public class UserHasIdSpecification : Specification<FoxCentral.Domain.FoxCentralUser>
    {
        readonly int id;

        public UserHasIdSpecification(int id)
        {
            // Zero and negative ids throw ArgumentOutOfRangeException, so the predicate only ever
            // compares against a positive id.
            if (id <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(id));
            }

            this.id = id;
        }

        public override Expression<Func<FoxCentral.Domain.FoxCentralUser, bool>> ToExpression() =>
            user => user.Id.Equals(id);
    }
}
