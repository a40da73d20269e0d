/*
 * Checks SAS token strings. IsSasTokenValid requires a non-blank token that, once URL-decoded, is
 * an absolute URI with an expiry value. HasSasTokenExpired parses that expiry and compares it with
 * the current time moved forward by the configured clock skew. Both methods decode first and share
 * ExtractExpiryTime. Blob storage expiries are parsed as date-time text and event hub expiries as
 * seconds since the Unix epoch. HasSasTokenExpired has no try/catch, so parse errors reach its
 * caller.
 */
namespace Cytemex.Analytics.Services.Client.Validators
{
    using System;
    using System.Globalization;
    using System.Linq;
    using Common.Contracts;
    using Common.Enums;
    using Microsoft.Extensions.Logging;
    using Cytemex.Analytics.Services.Client.Extensions;

    /// <inheritdoc cref="ISasTokenValidator" />
    public class SasTokenValidator : ISasTokenValidator
    {
        private readonly ITalonConfiguration talonConfiguration;
        private ILogger<SasTokenValidator> logger;

        /// <summary>
        ///     Initializes an instance of <see cref="SasTokenValidator" />.
        /// </summary>
        /// <param name="talonConfiguration">Talon configuration.</param>
        /// <param name="loggerFactory">Logger factory instance.</param>
        public SasTokenValidator(ITalonConfiguration talonConfiguration, ILoggerFactory loggerFactory)
        {
            this.talonConfiguration = talonConfiguration;
            this.logger = loggerFactory.CreateLogger<SasTokenValidator>();
        }

        /// <inheritdoc />
        public bool HasSasTokenExpired(string sasToken, SasTokenType sasTokenType)
        {
            sasToken = System.Web.HttpUtility.UrlDecode(sasToken);
            this.logger.LogDebug($"Checking if token has expired: {sasTokenType}");

            // A token that is not an absolute URI is reported as expired (true), not as an error.
            if (!Uri.TryCreate(sasToken, UriKind.Absolute, out _))
            {
                this.logger.LogWarning($"SAS token is not a valid URI. {sasTokenType}");
                return true;
            }

            string expiryTime = this.ExtractExpiryTime(sasToken);

            DateTimeOffset localDateTime;

            switch (sasTokenType)
            {
                case SasTokenType.BlobStorage:
                    this.logger.LogDebug("Determining expiry datetime for blob storage SAS token");

                    // The text is parsed as a date-time adjusted to UTC, then converted to local
                    // time so that it can be compared with DateTimeOffset.Now.
                    localDateTime = TimeZoneInfo.ConvertTime(DateTimeOffset.Parse(expiryTime, null, DateTimeStyles.AdjustToUniversal), TimeZoneInfo.Local);

                    break;
                case SasTokenType.EventHub:
                    this.logger.LogDebug("Determining expiry datetime for event hub SAS token");

                    // The Unix epoch at UTC offset zero, which is the base that event hub expiries
                    // count from.
                    DateTimeOffset utcDateTime = new DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeZoneInfo.Utc.BaseUtcOffset);

                    localDateTime = TimeZoneInfo.ConvertTime(utcDateTime.AddSeconds(Convert.ToDouble(expiryTime)), TimeZoneInfo.Local);

                    break;
                default:
                    this.logger.LogError($"Unknown SAS token type {sasTokenType.ToString()}");
                    // An unknown token type returns false, which means not expired.
                    return false;
            }

            this.logger.LogInformation($"Token expiry date: {localDateTime:yyyy-MM-dd hh:mm:ss}");

            // The skew moves "now" forward, so a token counts as expired that many minutes early.
            // With a skew of 5, a token expiring in 4 minutes returns true; an exact match also
            // counts as expired.
            if (DateTimeOffset.Now.AddMinutes(this.talonConfiguration.SdkSettings.SasTokenClockSkewInMinutes) >= localDateTime)
            {
                this.logger.LogInformation($"SAS token has expired: {sasTokenType}");
                return true;
            }

            this.logger.LogInformation($"SAS token has not expired: {sasTokenType}");
            return false;
        }

        /// <inheritdoc />
        public bool IsSasTokenValid(string sasToken)
        {
            // Blank input is rejected before decoding, so null never reaches UrlDecode.
            if (string.IsNullOrWhiteSpace(sasToken))
            {
                this.logger.LogWarning($"SAS token is not valid (is null or empty): {sasToken}");
                return false;
            }

            // Any exception thrown while decoding or extracting is logged and reported as invalid
            // instead of being thrown.
            try
            {
                sasToken = System.Web.HttpUtility.UrlDecode(sasToken);
                this.logger.LogDebug("Checking if SAS token is valid");

                if (!Uri.TryCreate(sasToken, UriKind.Absolute, out _))
                {
                    this.logger.LogWarning("SAS token is not valid (is not a URI)");
                    return false;
                }

                // Only the presence of an expiry is checked here, not whether it parses or lies in
                // the future.
                if (string.IsNullOrWhiteSpace(this.ExtractExpiryTime(sasToken)))
                {
                    this.logger.LogWarning("SAS token is not valid (no expiry datetime component)");
                    return false;
                }
            }
            catch (Exception ex)
            {
                this.logger.LogError(ex, "SAS token is not valid");
                return false;
            }

            this.logger.LogInformation("SAS token is valid");
            return true;
        }

        private string ExtractExpiryTime(string sasToken)
        {
            this.logger.LogDebug("Extracting expiry datetime from SAS token");

            string expiryTime = sasToken.Split('&').FirstOrDefault(q => q.Contains("se="));
            if (expiryTime == null)
            {
                return expiryTime;
            }

            int index = expiryTime.IndexOf('=');
            // Everything after the first '=' is kept, so later '=' characters stay in the value;
            // "se=123" yields "123".
            string expiryTimeData = expiryTime.Substring(index + 1);

            this.logger.LogDebug("Successfully extracted expiry datetime: " + expiryTimeData);
            return expiryTimeData;
        }
    }
}
