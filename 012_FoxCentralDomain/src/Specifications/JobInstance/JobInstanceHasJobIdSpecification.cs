/*
 * Matches the job instances that belong to one job by comparing JobId with a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceHasJobIdSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        readonly int jobId;

        public JobInstanceHasJobIdSpecification(int jobId)
        {
            // Zero or negative job ids throw ArgumentOutOfRangeException before the value is
            // stored.
            if (jobId <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(jobId));
            }

            this.jobId = jobId;
        }

        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (jobInstance) =>
                jobInstance.JobId.Equals(jobId);
    }
}
