namespace Cytemex.Analytics.Services.Client.Services
{
    using System;
    using System.Threading;
    using System.Threading.Tasks;
    using Cytemex.Analytics.Services.Client.Validators;
    using Cytemex.Analytics.Services.Common.Contracts;

    /// <summary>
    /// <see cref="ISystemClockService"/> implementation.
    /// </summary>
    public class SystemClockService : ISystemClockService
    {
        /// <summary>
        /// Gets the current time as a <see cref="DateTimeOffset"/> instance in Coordinated Universal Time (UTC).
        /// </summary>
        public DateTimeOffset UtcNow
        {
            get
            {
                // DateTime.UtcNow has Kind Utc, so the resulting offset is zero.
                return new DateTimeOffset(DateTime.UtcNow);
            }
        }

        /// <summary>
        /// Gets a <see cref="DateTimeOffset"/> that is set to the current local time.
        /// </summary>
        public DateTimeOffset Now
        {
            get
            {
                return DateTimeOffset.Now;
            }
        }

        /// <summary>
        /// Delay method.
        /// </summary>
        /// <param name="delay">Timespan to delay for.</param>
        /// <param name="cancellationToken">CancellationToken.</param>
        /// <returns>An asynchronous task.</returns>
        public async Task Delay(TimeSpan delay, CancellationToken cancellationToken)
        {
            // delay is a struct, so this null check can never fail.
            Guard.ArgumentNotNull(nameof(delay), delay);
            // CancellationToken is a struct, so this null check can never fail.
            Guard.ArgumentNotNull(nameof(cancellationToken), cancellationToken);

            await Task.Delay(delay, cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Delay method.
        /// </summary>
        /// <param name="delay">Timespan to delay for.</param>
        /// <returns>An asynchronous task.</returns>
        public async Task Delay(TimeSpan delay)
        {
            Guard.ArgumentNotNull(nameof(delay), delay);

            await Task.Delay(delay).ConfigureAwait(false);
        }
    }
}
