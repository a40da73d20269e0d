/*
 * Tunables for file write buffering, log size, SAS token retries and clock skew, API address and
 * signature expiry. Range and Required apply only when the object goes through DataAnnotations
 * validation. Assigning an out-of-range value does not throw.
 */
using System.ComponentModel.DataAnnotations;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class SdkSettings
    {
        /// <summary>
        /// Has no initializer, so its default of 0 fails this range until a value of 1 or more is
        /// set.
        /// </summary>
        [Range(1, int.MaxValue, ErrorMessage = "FileWriteSubsequentRequestIgnorePeriodSeconds must be greater than 0.")]
        public int FileWriteSubsequentRequestIgnorePeriodSeconds { get; set; }

        [Range(0, int.MaxValue, ErrorMessage = "FileWriteBufferSize must be a non-negative integer.")]
        public int FileWriteBufferSize { get; set; }

        public ProxySettings ProxySettings { get; set; }

        /// <summary>
        /// Defaults to 15 seconds, so a fresh instance passes this check.
        /// </summary>
        [Range(1, int.MaxValue, ErrorMessage = "FileWriteBufferPeriodSeconds must be greater than 0.")]
        public int FileWriteBufferPeriodSeconds { get; set; } = 15;

        [Range(0, int.MaxValue, ErrorMessage = "LogFileSizeInMB must be a non-negative integer.")]
        public double LogFileSizeInMB { get; set; } = 2;

        /// <summary>
        /// Defaults to 3; the smallest accepted value is 1.
        /// </summary>
        [Range(1d, double.PositiveInfinity, ErrorMessage = "SAS Retry limit must be greater than 1")]
        public int SasTokenRequestRetryLimit { get; set; } = 3;

        /// <summary>
        /// Defaults to 5, the lowest value accepted.
        /// </summary>
        [Range(5d, double.PositiveInfinity, ErrorMessage = "SAS token skew in minutes must be at least 5 minutes.")]
        public int SasTokenClockSkewInMinutes { get; set; } = 5;

        /// <summary>
        /// Starts as the production server address from WellKnown.
        /// </summary>
        [Required(AllowEmptyStrings = false, ErrorMessage = "Api server url cannot be null or empty.")]
        public string ApiUrl { get; set; } = WellKnown.Servers.Production;

        /// <summary>
        /// Defaults to 60 * 60 = 3600 seconds, one hour; any value below 60 fails validation.
        /// </summary>
        [Range(60d, double.PositiveInfinity, ErrorMessage = "Authorization Signature Expiry must be at least 1 minute.")]
        public int AuthorizationSignatureExpiryTimeInSeconds { get; set; } = 60 * 60;
    }
}
