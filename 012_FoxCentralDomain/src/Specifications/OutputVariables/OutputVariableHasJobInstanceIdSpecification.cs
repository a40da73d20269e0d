/*
 * Matches output variables whose JobInstanceId equals a given id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.OutputVariables
{
    public class OutputVariableHasJobInstanceIdSpecification : Specification<OutputVariable>
    {
        readonly int jobInstanceId;

        public OutputVariableHasJobInstanceIdSpecification(int jobInstanceId)
        {
            // No range check is made, so zero or negative ids are accepted and compared as given.
            this.jobInstanceId = jobInstanceId;
        }

        public override Expression<Func<OutputVariable, bool>> ToExpression() =>
            (outputVariable) =>
                outputVariable.JobInstanceId == jobInstanceId;
    }
}
