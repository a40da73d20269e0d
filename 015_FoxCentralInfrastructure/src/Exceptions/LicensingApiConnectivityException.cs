/*
 * Subclass of LicensingApiException whose message ends with the base address that could not be
 * reached, so handlers that catch the base type also catch it.
 */
namespace FoxCentral.Infrastructure.Exceptions
{
    public class LicensingApiConnectivityException : LicensingApiException
    {
        public LicensingApiConnectivityException(string baseAddress) : base("Unable to connect to the licensing api at address: " + baseAddress)
        {
        }
    }
}
