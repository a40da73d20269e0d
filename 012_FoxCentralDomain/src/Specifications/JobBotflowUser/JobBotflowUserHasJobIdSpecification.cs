/*
 * Matches JobBotflowUser rows whose JobId equals a given positive id, which selects every user
 * linked to that job.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobBotflowUser
{
    public class JobBotflowUserHasJobIdSpecification : Specification<FoxCentral.Domain.JobBotflowUser>
    {
        readonly int id;

        public JobBotflowUserHasJobIdSpecification(int id)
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
                jbu.JobId.Equals(id);
    }
}
