/*
 * Matches schedules whose Id equals a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class ScheduleHasIdSpecification : Specification<FoxCentral.Domain.Schedule>
    {
        readonly int id;
        
        public ScheduleHasIdSpecification(int id)
        {
            // Zero or negative ids throw ArgumentOutOfRangeException at construction, so no
            // predicate is ever built for them.
            if (id <= 0)
                throw new ArgumentOutOfRangeException(nameof(id));

            this.id = id;
        }

        public override Expression<Func<FoxCentral.Domain.Schedule, bool>> ToExpression() =>
            (schedule) =>
                schedule.Id.Equals(id);
    }
}
