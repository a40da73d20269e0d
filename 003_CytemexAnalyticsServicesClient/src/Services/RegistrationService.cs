namespace Cytemex.Analytics.Services.Client.Services
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.Extensions.Logging;
    using Cytemex.Analytics.Services.Client.Validators;
    using Cytemex.Analytics.Services.Common.Contracts;
    using Cytemex.Analytics.Services.Common.DTOs.ApiClient;
    using Cytemex.Analytics.Services.Common.Models;

    /// <summary>
    /// <see cref="IRegistrationService"/> implementation.
    /// </summary>
    public class RegistrationService : IRegistrationService
    {
        private readonly ITalonConfiguration configuration;
        private readonly INasSdkHttpClient nasSdkHttpClient;
        private ILogger<RegistrationService> logger;

        public RegistrationService(
            ITalonConfiguration configuration,
            INasSdkHttpClient nasSdkHttpClient,
            ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(configuration), configuration);
            Guard.ArgumentNotNull(nameof(nasSdkHttpClient), nasSdkHttpClient);

            this.configuration = configuration;
            this.nasSdkHttpClient = nasSdkHttpClient;

            this.logger = loggerFactory.CreateLogger<RegistrationService>();
        }

        /// <summary>
        /// Registering with the Nebula API service will allocate the client id to an isolation id, which allows Talon SDK clients
        /// to send their events to the allocated Nebula data partition.
        /// </summary>
        /// <param name="productType">The value that represents the product type within the license specification (NWFA6, NWFA7, NCCSTI6, Talon, NCC_DP_NonPrd).</param>
        /// <param name="license">The DER-binary format contents of the public key section of the license.</param>
        /// <param name="clientId">A unique identifier that identifies the source of the telemetry data. Client Identifier is a guid.</param>
        /// <param name="publicKey">The BASE64 URL Safe string of the public key in Elliptic Curve Integrated Encryption Scheme (ECIES) .NET format.</param>
        /// <param name="region">The string short code of the region, as described in the developer documentation.</param>
        /// <returns>The isolation id that was allocated and the where the data will be sent to.</returns>
        public async Task<TalonInfo> RegisterIsolationId(string productType, byte[] license, string clientId, string publicKey, string region)
        {
            this.logger.LogInformation("Registering isolation id");
            Guard.ArgumentNotNullOrWhiteSpace(nameof(productType), productType);
            Guard.ArgumentNotNull(nameof(license), license);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(clientId), clientId);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(publicKey), publicKey);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(region), region);

            var isolationRequestModel = new IsolationRequestModel
            {
                ClientId = clientId,
                License = license,
                ProductType = productType,
                PublicKey = publicKey,
                Region = region,
            };

            this.logger.LogInformation("Sending register request");
            var result = await this.nasSdkHttpClient.RegisterAsync(isolationRequestModel).ConfigureAwait(false);

            this.logger.LogInformation($"Successfully registered isolation id: {result.IsolationId} for region: {result.Region}");
            // Only the region and the isolation id from the response are passed back to the
            // caller.
            return new TalonInfo
            {
                Region = result.Region,
                IsolationId = result.IsolationId,
            };
        }

        /// <summary>
        /// Updates the isolation id registration. Can be used to change the product type, public key and license.
        /// </summary>
        /// <param name="isolationId">The isolation id to update.</param>
        /// <param name="productType">The value that represents the product type within the license specification (NWFA6, NWFA7, NCCSTI6, Talon, NCC_DP_NonPrd).</param>
        /// <param name="license">The DER-binary format contents of the public key section of the license.</param>
        /// <param name="clientId">A unique identifier that identifies the source of the telemetry data. Client Identifier is a guid.</param>
        /// <param name="publicKey">The BASE64 URL Safe string of the public key in Elliptic Curve Integrated Encryption Scheme (ECIES) .NET format.</param>
        /// <returns>The isolation id that was allocated and the where the data will be sent to.</returns>
        public async Task<TalonInfo> UpdateIsolationId(Guid isolationId, string productType, byte[] license, string clientId, string publicKey)
        {
            this.logger.LogInformation("Updating isolation id");
            Guard.ArgumentNotNullOrWhiteSpace(nameof(productType), productType);
            Guard.ArgumentNotNull(nameof(license), license);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(clientId), clientId);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(publicKey), publicKey);

            var isolationRequestModel = new IsolationUpdateRequestModel
            {
                ClientId = clientId,
                License = license,
                ProductType = productType,
                PublicKey = publicKey,
            };

            this.logger.LogInformation("Sending update request");
            var result = await this.nasSdkHttpClient.UpdateRegistrationAsync(isolationId, isolationRequestModel).ConfigureAwait(false);

            this.logger.LogInformation($"Successfully updated isolation id: {result.IsolationId} for region: {result.Region}");
            return new TalonInfo
            {
                Region = result.Region,
                IsolationId = result.IsolationId,
            };
        }

        /// <summary>
        /// Requests the nebula access token.
        /// </summary>
        /// <returns>The nebula access token.</returns>
        public async Task<NebulaAccessToken> RequestAccessToken()
        {
            // Uses the isolation id from the configuration rather than from a parameter, so
            // registration must have stored it there first.
            var isolationId = this.configuration.ClientSettings.IsolationId;
            this.logger.LogInformation("Requesting Nebula access token for isolation id: " + isolationId);
            this.logger.LogInformation("Sending get access token request");
            var result = await this.nasSdkHttpClient.GetNebulaAccessTokenAsync(isolationId).ConfigureAwait(false);

            this.logger.LogInformation($"Successfully requested access token for isolation id: {result.IsolationId}");
            // The isolation id comes from the response, not from the configuration value that was
            // sent.
            return new NebulaAccessToken(result.IsolationId, result.AccessToken);
        }
    }
}
