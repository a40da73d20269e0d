/*
 * Matches job instances whose JobId appears in a given sequence of ids.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstance
{
    public class JobInstanceHasJobIdsSpecification : Specification<FoxCentral.Domain.JobInstance>
    {
        readonly IEnumerable<int> jobBotflowIds;

        public JobInstanceHasJobIdsSpecification(IEnumerable<int> jobBotflowIds)
        {
            // Null throws ArgumentNullException, while an empty sequence is accepted and then
            // matches no instance.
            this.jobBotflowIds = jobBotflowIds ?? throw new ArgumentNullException(nameof(jobBotflowIds));
        }

        /// <summary>
        /// The sequence is stored by reference and not copied at construction, and Contains tests
        /// each instance's JobId against it.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.JobInstance, bool>> ToExpression() =>
            (jobInstance) =>
                jobBotflowIds.Contains(jobInstance.JobId);
    }
}
