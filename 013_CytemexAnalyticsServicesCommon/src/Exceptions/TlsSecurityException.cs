/*
 * Configuration exception with a fixed message requiring TLS 1.2. Handlers for
 * InvalidConfigurationException catch it too.
 */
namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class TlsSecurityException : InvalidConfigurationException
    {
        public TlsSecurityException()
            : base("Security protocol must include TLS12")
        {
        }
    }
}
