using System;
using System.Linq.Expressions;
using FoxCentral.Domain.Dtos;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.FailedRetryInstanceDto
{
    /// <summary>
    /// Checks if the retry period has passed since the last CB event,
    /// the period doubling with each attempt number of that event
    /// </summary>
    public class FailedRetryInstanceDtoTriggerTimePassed : Specification<Dtos.FailedRetryInstanceDto>
    {
        private readonly int millisecondPeriod;

        public FailedRetryInstanceDtoTriggerTimePassed(int millisecondPeriod)
        {
            this.millisecondPeriod = millisecondPeriod;
        }

        public override Expression<Func<Dtos.FailedRetryInstanceDto, bool>> ToExpression()
        {
            // Calls a private method, so the expression can only run in memory, not be translated
            // to a store query.
            return dto => this.RetryTimePassed(dto);
        }

        private bool RetryTimePassed(Dtos.FailedRetryInstanceDto dto)
        {
            // Compares against local time; EventTime is a DateTimeOffset, so the offset is
            // respected.
            var dateNow = DateTimeOffset.Now;
            var lastEvent = dto.MostRecentCallbackEvent;

            // The period is cut to whole seconds before doubling, so 1500 ms acts as 1 s; with
            // 2000 ms and attempt 3 the wait is 2 * 8 = 16 s. A period under 1000 ms makes the
            // wait zero.
            return lastEvent.FoxEvent.EventTime.AddSeconds((millisecondPeriod / 1000) * Math.Pow(2, lastEvent.AttemptNumber)) < dateNow;
        }
    }
}
