namespace Cytemex.Analytics.Services.Client.Strategies.Resilience
{
    using System;
    using Microsoft.Azure.Storage.RetryPolicies;
    using Validators;

    /// <summary>
    ///  The retry policy to use for Azure blob storage calls.
    /// </summary>
    public class AzureBlobRetryPolicy
    {
        /// <summary>
        ///  Gets the retry policy used for Azure blob storage calls.
        ///  </summary>
        ///  <param name="attempt">Retry attempts</param>
        ///  <returns>Retry policy for Azure blob storage calls.</returns>
        public static IExtendedRetryPolicy GetRetryPolicy(int attempt = 3)
        {
            // A zero or negative attempt count is rejected before any policy is built.
            Guard.ArgumentIsNotNegative(nameof(attempt), attempt);

            // Backoff grows exponentially from a 3 second base, for at most the given number of
            // attempts.
            return new ExponentialRetry(deltaBackoff: TimeSpan.FromSeconds(3), maxAttempts: attempt);
        }
    }
}
