/*
 * Creates the Polly retry policy for SAS token requests, with the retry limit read from the SDK
 * settings.
 */
using Cytemex.Analytics.Services.Client.Strategies.Resilience;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;
using Polly.Retry;

namespace Cytemex.Analytics.Services.Client.Factories
{
    public class SasTokenRetryStrategyFactory : ISasTokenRetryStrategyFactory
    {
        private readonly ITalonConfiguration talonConfiguration;

        public SasTokenRetryStrategyFactory(ITalonConfiguration talonConfiguration)
        {
            Guard.ArgumentNotNull(nameof(talonConfiguration), talonConfiguration);
            this.talonConfiguration = talonConfiguration;
        }

        public AsyncRetryPolicy GetAsyncRetryPolicy()
        {
            // The limit is read from the configuration on every call, so each new policy uses the
            // current value.
            return new SasRetryCustomTimesAsync(this.talonConfiguration.SdkSettings.SasTokenRequestRetryLimit).Strategy;
        }
    }
}
