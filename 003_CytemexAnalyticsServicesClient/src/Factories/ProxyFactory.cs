/*
 * Builds a WebProxy from the SDK proxy settings in the configuration, or returns null when
 * proxying is off.
 */
using System.Net;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;

namespace Cytemex.Analytics.Services.Client.Factories
{
    public class ProxyFactory : IProxyFactory
    {
        private readonly ITalonConfiguration talonConfiguration;

        public ProxyFactory(ITalonConfiguration talonConfiguration)
        {
            Guard.ArgumentNotNull(nameof(talonConfiguration), talonConfiguration);
            this.talonConfiguration = talonConfiguration;
        }

        public IWebProxy GetWebProxy()
        {
            var proxySettings = this.talonConfiguration.SdkSettings.ProxySettings;
            // Missing settings and disabled settings both mean no proxy, and callers use the null
            // result to skip proxy setup.
            if (proxySettings == null || !proxySettings.Enabled)
            {
                return null;
            }

            var proxy = new WebProxy
            {
                Address = proxySettings.ProxyUrl,
                UseDefaultCredentials = proxySettings.UseDefaultCredentials
            };

            // Explicit credentials are attached only when default credentials are not used, taking
            // the user name and password from the settings.
            if (!proxySettings.UseDefaultCredentials)
            {
                proxy.Credentials = new NetworkCredential(
                    proxySettings.ProxyUserName,
                    proxySettings.ProxyPassword);
            }

            return proxy;
        }
    }
}
