/*
 * Produces a Base64 RSA signature of a UTF-8 string. Each call loads the private key from the
 * injected NASInMemoryKey into the RSACryptoServiceProvider field through FromNasXmlString, then
 * signs the text's bytes with SHA-256. An exception while loading the key or signing is logged and
 * turned into an empty string instead of being thrown, so callers must treat an empty result as
 * failure.
 */
namespace Cytemex.Analytics.Services.Client.Services
{
    using System;
    using System.Security.Cryptography;
    using System.Text;
    using Common.Contracts;
    using Microsoft.Extensions.Logging;
    using Cytemex.Analytics.Services.Client.Extensions;
    using Cytemex.Analytics.Services.Client.Providers.Keys;
    using Cytemex.Analytics.Services.Client.Validators;

    /// <inheritdoc />
    public class CryptoService : ICryptoService
    {
        private readonly RSACryptoServiceProvider cryptoService;
        private readonly NASInMemoryKey keys;
        private ILogger<CryptoService> logger;

        public CryptoService(RSACryptoServiceProvider cryptoServiceProvider, NASInMemoryKey keys, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(cryptoServiceProvider), cryptoServiceProvider);
            Guard.ArgumentNotNull(nameof(keys), keys);

            this.cryptoService = cryptoServiceProvider;
            this.keys = keys;
            this.logger = loggerFactory.CreateLogger<CryptoService>();
        }

        /// <inheritdoc />
        public string CreateSignedSignature(string text)
        {
            this.logger.LogInformation("Creating signed signature for: " + text);
            // This guard sits outside the try block, so null or whitespace text throws to the
            // caller instead of returning an empty string.
            Guard.ArgumentNotNullOrWhiteSpace(nameof(text), text);

            try
            {
                string privateKey = this.keys.PrivateKey;
                this.logger.LogInformation("Initializing RSA object from XML string.");
                // The key is loaded on every call, so a new value in keys.PrivateKey is used by
                // the next signature.
                this.cryptoService.FromNasXmlString(privateKey);

                this.logger.LogInformation("Encoding text");
                byte[] signedData = Encoding.UTF8.GetBytes(text);

                this.logger.LogInformation("Signing data");
                string signatureResults =
                    Convert.ToBase64String(this.cryptoService.SignData(signedData, new SHA256CryptoServiceProvider()));

                this.logger.LogInformation("Successfully created signed signature for: " + text);
                return signatureResults;
            }
            catch (Exception ex)
            {
                this.logger.LogError(ex, "Failed to create signed signature: " + text);
                return string.Empty;
            }
        }
    }
}
