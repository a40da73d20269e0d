/*
 * Matches the result data that belongs to one work item by comparing WorkItemId with a given
 * positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.ResultData
{
    public class ResultDataHasWorkItemIdSpecification : Specification<FoxCentral.Domain.ResultData>
    {
        readonly int workItemId;
        
        public ResultDataHasWorkItemIdSpecification(int workItemId)
        {
            // Zero or negative work item ids throw ArgumentOutOfRangeException before the value is
            // stored.
            if (workItemId <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(workItemId));
            }

            this.workItemId = workItemId;
        }

        public override Expression<Func<FoxCentral.Domain.ResultData, bool>> ToExpression() =>
            (resultData) =>
                resultData.WorkItemId.Equals(workItemId);
    }
}
