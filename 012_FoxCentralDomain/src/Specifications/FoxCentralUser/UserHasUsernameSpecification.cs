/*
 * Matches users whose UserName equals a string fixed at construction, calling Equals on the stored
 * value.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.FoxCentralUser
{
    public class UserHasUsernameSpecification : Specification<FoxCentral.Domain.FoxCentralUser>
    {
        readonly string username;

        public UserHasUsernameSpecification(string username)
        {
            // Null is not rejected here, and a compiled predicate built from a null username
            // throws NullReferenceException when it runs.
            this.username = username;
        }

        public override Expression<Func<FoxCentral.Domain.FoxCentralUser, bool>> ToExpression() =>
                user =>
                    username.Equals(user.UserName);
    }
}
