/*
 * Matches result data whose JobInstanceId equals a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.ResultData
{
    public class ResultDataHasJobInstanceIdSpecification : Specification<FoxCentral.Domain.ResultData>
    {
        readonly int id;
        
        public ResultDataHasJobInstanceIdSpecification(int id)
        {
            // Zero or negative ids throw ArgumentOutOfRangeException at construction, so the
            // stored id is always positive.
            if (id <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(id));
            }

            this.id = id;
        }

        public override Expression<Func<FoxCentral.Domain.ResultData, bool>> ToExpression() =>
            (resultData) =>
                resultData.JobInstanceId.Equals(id);
    }
}
