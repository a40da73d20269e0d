// Stand-in for HTTP.sys (Microsoft.AspNetCore.Server.HttpSys), which runs on Windows only. On Windows
// UseHttpSysOrKestrel is UseHttpSys; elsewhere the same options callback configures Kestrel: the same
// URL prefixes (https with the configured certificate thumbprint from the current user's store, else
// the ASP.NET Core development certificate of `dotnet dev-certs https`), the same MaxConnections and
// MaxRequestBodySize limits, and, in place of the Windows sign-in HTTP.sys does before the pipeline,
// the "Windows" scheme of WindowsSignInHandler run ahead of every request.
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Server.HttpSys;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;

namespace Microsoft.AspNetCore.Hosting
{
    public static class HttpSysStandInExtensions
    {
        public static IWebHostBuilder UseHttpSysOrKestrel(this IWebHostBuilder hostBuilder, Action<HttpSysOptions> options)
        {
            if (OperatingSystem.IsWindows())
            {
                return hostBuilder.UseHttpSys(options);
            }

            return hostBuilder.UseKestrel().ConfigureServices(services =>
            {
                services.Configure(options);
                services.AddTransient<IConfigureOptions<Microsoft.AspNetCore.Server.Kestrel.Core.KestrelServerOptions>, KestrelFromHttpSysOptions>();
                services.AddTransient<IStartupFilter, WindowsSignInStartupFilter>();
                services.AddAuthentication().AddScheme<AuthenticationSchemeOptions, WindowsSignInHandler>(WindowsSignInHandler.SchemeName, null);
            });
        }
    }
}
