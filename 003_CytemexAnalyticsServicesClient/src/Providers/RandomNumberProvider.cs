/*
 * Produces random integers in a given non-negative range from a cryptographic generator. Each call
 * reads four random bytes and treats them as an unsigned 32-bit value. It then scales that value
 * onto the range [minimum, maximum] and checks the result is in range, trying at most ten times.
 */
using System;
using System.Security.Cryptography;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;

namespace Cytemex.Analytics.Services.Client.Providers
{
    public class RandomNumberProvider : IRandomNumberProvider
    {
        private const int ExecutionLimit = 10;
        /// <summary>
        /// Each instance owns its own generator, which the finalizer disposes when that instance
        /// is collected.
        /// </summary>
        private readonly RNGCryptoServiceProvider cryptoServiceProvider = new RNGCryptoServiceProvider();
        private readonly ILogger<RandomNumberProvider> logger;

        /// <summary>
        /// GenerateRandomNumber sets these fields before each attempt so that
        /// TryConvertToRandomInteger can read the current range.
        /// </summary>
        private int minRange;
        private int maxRange;

        public RandomNumberProvider(ILoggerFactory loggerFactory)
        {
            this.logger = loggerFactory.CreateLogger<RandomNumberProvider>();
        }

        ~RandomNumberProvider()
        {
            cryptoServiceProvider.Dispose();
        }

        public int GenerateRandomNumber(int minimumNumber, int maximumNumber)
        {
            this.logger.LogDebug(string.Format("Generating random number between {0} and {1}", minimumNumber, maximumNumber));
            Guard.ArgumentIsNotNegative(nameof(minimumNumber), minimumNumber);
            Guard.ArgumentIsNotNegative(nameof(maximumNumber), maximumNumber);

            // The range must be non-empty and ordered, so equal bounds such as 5 and 5 are
            // rejected as well as reversed ones.
            if (minimumNumber == maximumNumber || maximumNumber < minimumNumber)
            {
                this.logger.LogError(string.Format("Invalid min ({0}) and max ({1}) range values.", minimumNumber, maximumNumber));
                throw new ArgumentException("Invalid min and max range values.");
            }

            minRange = minimumNumber;
            maxRange = maximumNumber;
            var randomBytes = new byte[4];
            var executionCount = 0;

            int randomNumber;
            // A new four-byte sample is drawn on each pass. The loop ends on the first in-range
            // result or after ExecutionLimit attempts.
            do
            {
                executionCount++;
                this.logger.LogDebug(string.Format("Trying to generate random number. Execution {0} of {1}", executionCount, ExecutionLimit));
                cryptoServiceProvider.GetBytes(randomBytes);
            }
            while (!TryConvertToRandomInteger(randomBytes, out randomNumber) && executionCount < ExecutionLimit);

            this.logger.LogInformation(string.Format("Successfully generated random number: {0}", randomNumber));
            return randomNumber;
        }

        private bool TryConvertToRandomInteger(byte[] randomBytes, out int randomInteger)
        {
            this.logger.LogDebug("Trying to convert bytes to random integer");
            var randomUnsigned = BitConverter.ToUInt32(randomBytes, 0);
            // The unsigned value divided by 4,294,967,295 lies between 0 and 1 inclusive. For 500
            // to 5000, a ratio of 0.5 gives 500 + 4500 × 0.5 = 2750, and the cast to int drops any
            // fraction.
            randomInteger = (int)(minRange + (maxRange - minRange) * (randomUnsigned / 4_294_967_295d));

            this.logger.LogInformation(string.Format("Successfully converted bytes to random integer: {0}", randomInteger));
            // The check is inclusive at both ends, so both the minimum and the maximum count as
            // valid results.
            return randomInteger >= minRange && randomInteger <= maxRange;
        }
    }
}
