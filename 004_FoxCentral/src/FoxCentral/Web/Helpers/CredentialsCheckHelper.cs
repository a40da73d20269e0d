/*
 * Reports whether both a product key and a licensing API key are present. Each provider is read
 * only when its IsSet returns true. The check passes only if both values are non-blank, so a
 * provider that is set but returns whitespace still fails it.
 */
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Common.Providers;

namespace FoxCentral.Web.Helpers
{
    public class CredentialsCheckHelper
    {
        public static bool LicenseCheck(ILicenseAPIKeyProvider licensingApiProvider, IProductKeyProvider keyProvider)
        {
            string? licensingApiKey = null;
            string? productKey = null;
            if (keyProvider.IsSet())
            {
                productKey = keyProvider.GetProductKey();
            }

            if (licensingApiProvider.IsSet())
            {
                licensingApiKey = licensingApiProvider.GetAPIKey();
            }

            return !string.IsNullOrWhiteSpace(productKey) && !string.IsNullOrWhiteSpace(licensingApiKey);
        }
    }
}
