/*
 * Gives a static entry point that checks its three dependencies for null and then hands off to a
 * newly built KeyProvider, returning the NASKey from its EnsureKeys. A fresh provider is created
 * on every call, so no provider object is reused between calls.
 */
namespace Cytemex.Analytics.Services.Client.Utilities
{
    using System.Threading.Tasks;
    using Common.Contracts;
    using Common.Models;
    using Cytemex.Analytics.Services.Client.Providers.Keys;
    using Cytemex.Analytics.Services.Client.Validators;

    internal static class CertificateUtil
    {
        internal static async Task<NASKey> EnsureKeys(IStorageProvider storageProvider, IRandomNumberProvider randomNumberProvider, Microsoft.Extensions.Logging.ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(storageProvider), storageProvider);
            Guard.ArgumentNotNull(nameof(randomNumberProvider), randomNumberProvider);

            Guard.ArgumentNotNull(nameof(loggerFactory), loggerFactory);

            return await new KeyProvider(storageProvider, randomNumberProvider, loggerFactory).EnsureKeys().ConfigureAwait(false);
        }
    }
}
