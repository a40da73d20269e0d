/*
 * Registers three service clients as single shared instances and supplies HttpClient instances,
 * built fresh for each resolution, that route through a proxy when proxy settings with an address
 * can be resolved.
 */
using Autofac;
using System.Net;
using System.Net.Http;

namespace FoxCentral.Infrastructure.Clients
{
    public class ClientModule : Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterType<LicenseServiceClient>().As<ILicenseServiceClient>().SingleInstance();
            builder.RegisterType<StateValidationClient>().As<IStateValidationClient>().SingleInstance();
            builder.RegisterType<NwcClient>().As<INwcClient>().SingleInstance();
            builder.Register(context =>
            {
                Settings.ProxyServerSettings proxySettings = null;
                // Any failure to resolve the proxy settings is swallowed, so the code falls back
                // to a direct client instead of failing the HttpClient resolution.
                try
                {
                    proxySettings = context.Resolve<Settings.ProxyServerSettings>();
                }
                catch
                {
                }

                // A blank or whitespace-only address counts as no proxy.
                if (proxySettings == null || string.IsNullOrWhiteSpace(proxySettings.Address))
                {
                    return new HttpClient();
                }

                // An unset BypassProxyOnLocal becomes false.
                return new HttpClient(new HttpClientHandler()
                {
                    UseDefaultCredentials = false,
                    Proxy = new WebProxy(proxySettings.Address, proxySettings.BypassProxyOnLocal ?? false),
                    UseProxy = true
                });
            }).As<HttpClient>().InstancePerDependency();
        }
    }
}
