// Stand-in for HTTP.sys: gives Kestrel the URL prefixes and limits set on HttpSysOptions.
using System.Net;
using System.Security.Cryptography.X509Certificates;
using Microsoft.AspNetCore.Server.HttpSys;
using Microsoft.AspNetCore.Server.Kestrel.Core;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Options;

namespace Microsoft.AspNetCore.Hosting
{
    /// <summary>
    /// HTTP.sys itself uses the certificate bound to the port in Windows' HTTP configuration. This
    /// stub instead uses the thumbprint setting, and when that is absent, Kestrel's default
    /// certificate.
    /// </summary>
    public class KestrelFromHttpSysOptions : IConfigureOptions<KestrelServerOptions>
    {
        // Where RPA Central keeps the thumbprint of its https certificate.
        public const string ThumbprintSetting = "RpaStartupConfiguration:HttpsCertificateThumbprint";

        private readonly IOptions<HttpSysOptions> httpSysOptions;
        private readonly IConfiguration configuration;

        public KestrelFromHttpSysOptions(IOptions<HttpSysOptions> httpSysOptions, IConfiguration configuration)
        {
            this.httpSysOptions = httpSysOptions;
            this.configuration = configuration;
        }

        public void Configure(KestrelServerOptions options)
        {
            // Only the two limits and the URL prefixes are carried over. Other HttpSysOptions
            // settings, such as Timeouts, have no effect in this stub, though HTTP.sys applies
            // them.
            var source = httpSysOptions.Value;
            // HTTP.sys takes -1 for no limit; Kestrel takes null.
            options.Limits.MaxConcurrentConnections = source.MaxConnections < 0 ? null : source.MaxConnections;
            options.Limits.MaxRequestBodySize = source.MaxRequestBodySize;

            // Without prefixes HTTP.sys listens on the host's configured urls, as Kestrel does.
            foreach (var prefix in source.UrlPrefixes)
            {
                Action<ListenOptions> listen = listenOptions =>
                {
                    if (prefix.IsHttps)
                    {
                        var certificate = FindCertificate(configuration[ThumbprintSetting]);
                        if (certificate != null) listenOptions.UseHttps(certificate);
                        else listenOptions.UseHttps();
                    }
                };

                if (string.Equals(prefix.Host, "localhost", StringComparison.OrdinalIgnoreCase))
                    options.ListenLocalhost(prefix.PortValue, listen);
                else if (IPAddress.TryParse(prefix.Host.Trim('[', ']'), out var address))
                    options.Listen(address, prefix.PortValue, listen);
                else
                    // "+", "*" or a host name: HTTP.sys takes it on every address.
                    options.ListenAnyIP(prefix.PortValue, listen);
            }
        }

        private static X509Certificate2 FindCertificate(string thumbprint)
        {
            if (string.IsNullOrWhiteSpace(thumbprint))
            {
                return null;
            }

            using var store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);
            var found = store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, false);
            return found.Count > 0 ? found[0] : null;
        }
    }
}
