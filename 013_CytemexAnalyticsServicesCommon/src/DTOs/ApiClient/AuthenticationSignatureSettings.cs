/*
 * Holds a relative path and an expiry time, kept as a string of ticks, for building a signature.
 */
namespace Cytemex.Analytics.Services.Common.DTOs.ApiClient
{
    public class AuthenticationSignatureSettings
    {
        public string RelativePath { get; set; }
        public string ExpiryTimeInTicks { get; set; }
    }
}
