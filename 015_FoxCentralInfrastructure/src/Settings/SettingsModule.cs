/*
 * Registers each strongly typed settings class in Autofac by binding the configuration section
 * named after that class. Every registration resolves IConfiguration from the container, so the
 * host must register it before the container is built. Binding runs inside each delegate, so
 * values are read at resolve time rather than at registration.
 */
using Autofac;
using Microsoft.Extensions.Configuration;
using FoxCentral.Infrastructure.Configuration;

namespace FoxCentral.Infrastructure.Settings;

public class SettingsModule : Module
{
    /// <summary>
    /// No lifetime is set, so Autofac uses instance per dependency. Each resolve reads the section
    /// again and binds a fresh object, which picks up reloaded configuration but pays the binding
    /// cost every time.
    /// </summary>
    protected override void Load(ContainerBuilder builder)
    {
        // Get<T> returns null when the section is missing or empty, and Autofac rejects a null
        // from a registration delegate. A missing section therefore shows up as a resolve failure
        // for that settings type.
        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(JobInstantiatorSettings))
                .Get<JobInstantiatorSettings>())
            .As<JobInstantiatorSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(RouteAuthorizationConfiguration))
                .Get<RouteAuthorizationConfiguration>())
            .As<RouteAuthorizationConfiguration>();

        // The binder sets LicenseCacheTimeInSeconds through its setter, so the one-day clamp also
        // applies to configured values.
        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(LicensingApiSettings))
                .Get<LicensingApiSettings>())
            .As<LicensingApiSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(NwcCallbackRetrySettings))
                .Get<NwcCallbackRetrySettings>())
            .As<NwcCallbackRetrySettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(RpaStartupConfiguration))
                .Get<RpaStartupConfiguration>())
            .As<RpaStartupConfiguration>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(BuildSettings))
                .Get<BuildSettings>())
            .As<BuildSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(CytemexSupportSettings))
                .Get<CytemexSupportSettings>())
            .As<CytemexSupportSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(BotStatusCheckSettings))
                .Get<BotStatusCheckSettings>())
            .As<BotStatusCheckSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(LicenseChangeDetectorSettings))
                .Get<LicenseChangeDetectorSettings>())
            .As<LicenseChangeDetectorSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(BotMinimumCompatibleVersion))
                .Get<BotMinimumCompatibleVersion>())
            .As<BotMinimumCompatibleVersion>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(DatasetSettings))
                .Get<DatasetSettings>())
            .As<DatasetSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(ProxyServerSettings))
                .Get<ProxyServerSettings>())
            .As<ProxyServerSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
            .GetSection(nameof(BotVpnSettings))
            .Get<BotVpnSettings>())
            .As<BotVpnSettings>();

         // Binding calls the validating setter, so a configured PermissionSetLimit of zero or less
         // throws while this settings object is being resolved. A missing key skips the setter and
         // leaves the limit at 0.
         builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(BotflowPermissionSettings))
                .Get<BotflowPermissionSettings>())
            .As<BotflowPermissionSettings>();

        // PageSize is validated the same way: a non-positive configured value makes resolution
        // fail.
        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(InstancePageSettings))
                .Get<InstancePageSettings>())
            .As<InstancePageSettings>();

        builder.Register(context => context.Resolve<IConfiguration>()
                .GetSection(nameof(AuditLogSettings))
                .Get<AuditLogSettings>())
            .As<AuditLogSettings>();
    }
}
