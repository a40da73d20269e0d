using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.FailedRetryInstanceDto
{
    /// <summary>
    /// An instance whose most recent callback failed is retried while its attempt number is below
    /// the maximum and once its retry period has passed (see FailedRetryInstanceDtoTriggerTimePassed).
    /// </summary>
    public class FailedRetryInstanceDtoShouldAttempt : Specification<Dtos.FailedRetryInstanceDto>
    {
        private readonly int millisecondPeriod;
        private readonly int maxRetryCount;

        public FailedRetryInstanceDtoShouldAttempt(int millisecondPeriod, int maxRetryCount)
        {
            this.millisecondPeriod = millisecondPeriod;
            this.maxRetryCount = maxRetryCount;
        }

        public override Expression<Func<Dtos.FailedRetryInstanceDto, bool>> ToExpression()
        {
            var triggerTimePassed = new FailedRetryInstanceDtoTriggerTimePassed(this.millisecondPeriod);
            return dto => dto.MostRecentCallbackEvent != null
                && !dto.MostRecentCallbackEvent.WasSuccessful
                && dto.MostRecentCallbackEvent.AttemptNumber < this.maxRetryCount
                && triggerTimePassed.IsSatisfiedBy(dto);
        }
    }
}
