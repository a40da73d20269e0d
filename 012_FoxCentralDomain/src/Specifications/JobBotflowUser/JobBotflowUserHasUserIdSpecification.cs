/*
 * Matches JobBotflowUser rows whose UserId equals a given positive id, which selects every job
 * link that user holds.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobBotflowUser
{
    public class JobBotflowUserHasUserIdSpecification : Specification<FoxCentral.Domain.JobBotflowUser>
    {
        readonly int id;

        public JobBotflowUserHasUserIdSpecification(int id)
        {
            // Zero or negative values throw ArgumentOutOfRangeException before the id is stored.
            if (id <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(id));
            }

            this.id = id;
        }

        public override Expression<Func<FoxCentral.Domain.JobBotflowUser, bool>> ToExpression() =>
            (jbu) =>
                jbu.UserId.Equals(id);
    }
}
