/*
 * Builds a Polly policy that retries only on SasTokenException. Before attempt n it waits 2^n
 * seconds plus 5 to 99 ms of random jitter. Each read of Strategy builds a new policy.
 */
namespace Cytemex.Analytics.Services.Client.Strategies.Resilience
{
    using System;
    using Common.Contracts;
    using Common.Exceptions;
    using Polly;
    using Polly.Retry;

    /// <inheritdoc />
    public class SasRetryCustomTimesAsync : ISasRetryStrategy
    {
        private readonly int retryTimes;

        /// <summary>
        /// Initializes an instance of <see cref="SasRetryCustomTimesAsync"/>
        /// </summary>
        /// <param name="retryTimes">Number of retry attempts</param>
        public SasRetryCustomTimesAsync(int retryTimes)
        {
            // The count is stored unchecked. For example, 3 gives waits of about 2, 4 and 8
            // seconds.
            this.retryTimes = retryTimes;
        }

        /// <inheritdoc />
        public AsyncRetryPolicy Strategy => Policy
            .Handle<SasTokenException>()
            .WaitAndRetryAsync(this.retryTimes, retryAttempt => TimeSpan.FromSeconds(Math.Pow(2, retryAttempt))
                                                  + TimeSpan.FromMilliseconds(new Random().Next(5, 100)));
    }
}
