/*
 * Matches the JobBotflowUser link row that joins one job to one user, and both ids must agree.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobBotflowUser
{
    public class JobBotflowUserHasJobIdAndUserIdSpecification : Specification<FoxCentral.Domain.JobBotflowUser>
    {
        readonly int jobId;
        readonly int userId;

        public JobBotflowUserHasJobIdAndUserIdSpecification(int jobId, int userId)
        {
            // Each id is checked on its own and must be positive; the job id is tested first, so
            // when both are invalid the exception names jobId.
            if (jobId <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(jobId));
            }

            if (userId <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(userId));
            }

            this.jobId = jobId;
            this.userId = userId;
        }

        /// <summary>
        /// The two comparisons are joined with &amp;&amp;, so a row with the right job but a
        /// different user does not match.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.JobBotflowUser, bool>> ToExpression() =>
            (x) =>
                x.JobId.Equals(jobId) && x.UserId.Equals(userId);
    }
}
