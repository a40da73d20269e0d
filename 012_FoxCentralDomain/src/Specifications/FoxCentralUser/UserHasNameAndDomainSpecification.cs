/*
 * Matches users whose UserName equals one stored string, which is given either whole or as
 * separate name and domain parts.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.FoxCentralUser
{
    public class UserHasNameAndDomainSpecification : Specification<FoxCentral.Domain.FoxCentralUser>
    {
        readonly string userName;

        public UserHasNameAndDomainSpecification(string username)
        {
            userName = username;
        }

        public UserHasNameAndDomainSpecification(string name, string domain)
        {
            userName = $"{domain}\\{name}";
        }

        public override Expression<Func<FoxCentral.Domain.FoxCentralUser, bool>> ToExpression() =>
            user => user.UserName == userName;
    }
}
