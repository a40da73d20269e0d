/*
 * Builds signed authentication strings for relative request paths. ConfigureAuthSignatureSettings
 * pairs a path with an expiry time, counted as UTC ticks from now plus the configured number of
 * seconds. GetAuthenticationSignature turns those settings into the text "path?se=ticks" and
 * passes it to the crypto service to sign. Callers are expected to build the settings with the
 * first method and then pass them to the second.
 */
using System;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client.Extensions;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.DTOs.ApiClient;

namespace Cytemex.Analytics.Services.Client.Providers
{
    public class AuthenticationSignatureProvider : IAuthenticationSignatureProvider
    {
        private readonly ITalonConfiguration settings;
        private readonly ICryptoService cryptoService;
        private ILogger<AuthenticationSignatureProvider> logger;

        public AuthenticationSignatureProvider(ITalonConfiguration settings, ICryptoService cryptoService, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(settings), settings);
            Guard.ArgumentNotNull(nameof(cryptoService), cryptoService);

            this.settings = settings;
            this.cryptoService = cryptoService;
            this.logger = loggerFactory.CreateLogger<AuthenticationSignatureProvider>();
        }

        public AuthenticationSignatureSettings ConfigureAuthSignatureSettings(string relativePath)
        {
            this.logger.LogInformation("Configuring auth signature settings");
            Guard.ArgumentNotNullOrWhiteSpace(nameof(relativePath), relativePath);
            // The expiry is now plus AuthorizationSignatureExpiryTimeInSeconds, turned into UTC
            // ticks and kept as decimal text. For example, 300 seconds puts it 3,000,000,000 ticks
            // after the current UTC tick count.
            var expiryTime = DateTimeOffset.Now.AddSeconds(this.settings.SdkSettings.AuthorizationSignatureExpiryTimeInSeconds).ConvertToUtcTicks().ToString();
            this.logger.LogInformation("Auth expiry time in ticks: " + expiryTime);

            return new AuthenticationSignatureSettings
            {
                RelativePath = relativePath,
                ExpiryTimeInTicks = expiryTime
            };
        }

        public string GetAuthenticationSignature(AuthenticationSignatureSettings authSignatureSettings)
        {
            this.logger.LogInformation("Getting auth signature");
            Guard.ArgumentNotNull(nameof(authSignatureSettings), authSignatureSettings);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(authSignatureSettings.RelativePath), authSignatureSettings.RelativePath);

            // The string to sign is the relative path, then "?se=", then the expiry ticks, as in
            // "/events?se=<ticks>". The expiry is not checked, so a null value leaves the text
            // ending in "se=".
            var stringToSign = authSignatureSettings.RelativePath + "?";
            stringToSign += "se=" + authSignatureSettings.ExpiryTimeInTicks;
            this.logger.LogInformation("Auth string to sign for signature: " + stringToSign);
            // The crypto service produces the signature from the full string, so a different path
            // or expiry gives a different signature.
            return this.cryptoService.CreateSignedSignature(stringToSign);
        }
    }
}
