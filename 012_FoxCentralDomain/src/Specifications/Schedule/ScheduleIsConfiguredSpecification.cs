/*
 * Matches schedules whose IsConfigured flag is true; it takes no parameters and reads that one
 * flag directly.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Schedule
{
    public class ScheduleIsConfiguredSpecification : Specification<FoxCentral.Domain.Schedule>
    {
        public override Expression<Func<FoxCentral.Domain.Schedule, bool>> ToExpression() =>
            (schedule) => schedule.IsConfigured;

    }
}
