namespace Cytemex.Analytics.Services.Client.Services
{
    using System;
    using Cytemex.Analytics.Services.Client.Validators;
    using Cytemex.Analytics.Services.Common.Contracts;

    /// <summary>
    /// <see cref="IFileSizeCalculatorService"/> implementation.
    /// </summary>
    public class FileSizeCalculatorService : IFileSizeCalculatorService
    {
        /// <summary>
        /// Get the mb size by the given number of bytes.
        /// </summary>
        /// <param name="numberOfBytes">Number of bytes.</param>
        /// <returns>The size in mb's.</returns>
        public double SizeInMB(int numberOfBytes)
        {
            // The int overload widens to long and delegates, so both overloads share one
            // conversion.
            Guard.ArgumentIsNotNegative(nameof(numberOfBytes), numberOfBytes);

            return this.SizeInMB((long)numberOfBytes);
        }

        /// <summary>
        /// Get the mb size by the given number of bytes.
        /// </summary>
        /// <param name="numberOfBytes">Number of bytes.</param>
        /// <returns>The size in mb's.</returns>
        public double SizeInMB(long numberOfBytes)
        {
            Guard.ArgumentIsNotNegative(nameof(numberOfBytes), numberOfBytes);

            // Only zero gets past the guard to reach this branch, provided the guard rejects
            // negative values.
            if (numberOfBytes <= 0)
            {
                return 0;
            }

            // Uses decimal megabytes (10^6 bytes), not 2^20. For example, 2,500,000 bytes gives
            // 2.5.
            return numberOfBytes / (1 * Math.Pow(10, 6));
        }
    }
}
