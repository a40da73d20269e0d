namespace Cytemex.Analytics.Services.Client.Services
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.Extensions.Logging;
    using Cytemex.Analytics.Services.Client.Extensions;
    using Cytemex.Analytics.Services.Client.Validators;
    using Cytemex.Analytics.Services.Common.Contracts;
    using Cytemex.Analytics.Services.Common.DTOs.ApiClient;
    using Cytemex.Analytics.Services.Common.Exceptions;

    /// <summary>
    /// This service is responsible for calling the NebulaSdk client to get the sas tokens.
    /// This becomes extremely important because the sas tokens expire and we need
    /// to handle the requesting a refresh of the sas tokens.
    /// </summary>
    public class SasTokenService : ISasTokenService
    {
        private readonly ITalonConfiguration talonConfiguration;
        private readonly ISasTokenRetryStrategyFactory sasTokenRetryFactory;
        private readonly ISasTokenValidator sasTokenValidator;
        private readonly INasSdkHttpClient nasSdkHttpClient;

        private ILogger<SasTokenService> logger;

        public SasTokenService(
            ITalonConfiguration talonConfiguration,
            ISasTokenRetryStrategyFactory sasTokenRetryFactory,
            ISasTokenValidator sasTokenValidator,
            INasSdkHttpClient nasSdkHttpClient,
            ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(talonConfiguration), talonConfiguration);
            Guard.ArgumentNotNull(nameof(sasTokenRetryFactory), sasTokenRetryFactory);
            Guard.ArgumentNotNull(nameof(sasTokenValidator), sasTokenValidator);
            Guard.ArgumentNotNull(nameof(nasSdkHttpClient), nasSdkHttpClient);

            this.talonConfiguration = talonConfiguration;
            this.sasTokenRetryFactory = sasTokenRetryFactory;
            this.sasTokenValidator = sasTokenValidator;
            this.nasSdkHttpClient = nasSdkHttpClient;

            this.logger = loggerFactory.CreateLogger<SasTokenService>();
        }

        /// <summary>
        /// This method calls the isolation service with retry mechanisms to try and get the sas tokens.
        /// </summary>
        /// <returns>Returns a valid SasTokenResponse.</returns>
        public async Task<SasTokenResponse> RequestSasTokenWithRetry()
        {
            this.logger.LogInformation("Requesting SAS tokens");
            var policy = this.sasTokenRetryFactory.GetAsyncRetryPolicy();

            try
            {
                // The policy is built fresh for each call, so retry state is not shared between
                // calls.
                return await policy.ExecuteAsync(async () =>
                {
                    this.logger.LogInformation("Sending request to get SAS tokens");
                    var sasTokenResponse = await this.nasSdkHttpClient
                        .GetSasTokenAsync(this.talonConfiguration.ClientSettings.IsolationId)
                        .ConfigureAwait(false);

                    if (sasTokenResponse == null)
                    {
                        this.logger.LogWarning("Get SAS tokens response is null.");
                        throw new SasTokenException("Invalid SAS token result.");
                    }

                    this.logger.LogDebug("Checking if blob storage SAS token is valid");
                    this.CheckSasToken(sasTokenResponse.StorageSasToken, Common.Enums.SasTokenType.StorageSasToken);

                    this.logger.LogDebug("Checking if event hub SAS token is valid");
                    this.CheckSasToken(sasTokenResponse.EventHubSasToken, Common.Enums.SasTokenType.EventHubSasToken);

                    this.logger.LogInformation("Successfully requested SAS tokens");
                    return sasTokenResponse;
                }).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                this.logger.LogError(ex, "Failed to request a SAS token.");
                // After the retries are used up, every failure is wrapped in a single
                // SasTokenException; the cause is only logged.
                throw new SasTokenException("Failed to request a SAS token.");
            }
        }

        /// <summary>
        /// Validity is checked before expiry, so a malformed token is reported as invalid rather
        /// than as expired.
        /// </summary>
        private void CheckSasToken(string sasToken, Common.Enums.SasTokenType sasTokenType)
        {
            this.logger.LogDebug($"Checking SAS token: {sasTokenType}");

            // Both token types are sanitized here, unlike the cached check in
            // EventDataUploadService.
            var sanitizedSasToken = this.SanitizeSaSToken(sasToken);

            if (!this.sasTokenValidator.IsSasTokenValid(sanitizedSasToken))
            {
                this.logger.LogError("Invalid SAS token: " + sasTokenType);
                throw new SasTokenException("Invalid SAS token.");
            }

            if (this.sasTokenValidator.HasSasTokenExpired(sanitizedSasToken, sasTokenType))
            {
                this.logger.LogError("SAS token has expired: " + sasTokenType);
                throw new SasTokenException("SAS token has expired.");
            }

            this.logger.LogInformation("Successfully checked SAS token: " + sasTokenType);
        }

        /// <summary>
        /// In older versions of the talon sdk only a path to the sasToken was provided, e.g. /nebula/talon/rel1.0
        /// This has been updates so that the whole url will be provided, e.g. https://test.blob.core.windows.net/talon/rel1.0
        /// This method handles both cases so that both are supported.
        /// </summary>
        /// <param name="sasToken">The sas token to sanitize.</param>
        /// <returns>A sanitized version of the sastoken.</returns>
        private string SanitizeSaSToken(string sasToken)
        {
            this.logger.LogDebug("Sanitizing SAS token");
            if (string.IsNullOrWhiteSpace(sasToken))
            {
                return null;
            }

            var startIndex = sasToken.IndexOf("http");
            if (startIndex < 0)
            {
                return sasToken;
            }

            return sasToken.Substring(startIndex);
        }
    }
}
