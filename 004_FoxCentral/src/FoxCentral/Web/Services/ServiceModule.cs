using Autofac;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Specification;

namespace FoxCentral.Web.Services;

/// <summary>
/// Defines the auto fac module for the Web Services
/// Here is where we define the uses as defined in 
/// service interfaces and implementations
/// </summary>
public class ServiceModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        // Domain module, for Code like database 
        builder.RegisterModule<DatabaseModule>();

        // Service Module, for the services we create
        builder.RegisterModule<ServicesModule>();

        #region "Services"
        // Autofac defaults to one new instance per dependency here. Each service gets its own
        // dependencies, including its own FoxCentralContext as resolved by DatabaseModule's
        // registration.
        builder.RegisterType<BotflowService>().As<IBotflowService>();
        builder.RegisterType<RestartService>().As<IRestartService>();
        // If another registration for one of these interfaces comes later, Autofac resolves the
        // last one by default.
        builder.RegisterType<NwcResponseService>().As<INwcResponseService>();
        builder.RegisterType<BotService>().As<IBotService>();
        builder.RegisterType<LicenseRulesService>().As<ILicenseRulesService>();
        builder.RegisterType<BotStatusService>().As<IBotStatusService>();
        builder.RegisterType<JobBotflowService>().As<IJobBotflowService>();
        builder.RegisterType<ApplicationInfoService>().As<IApplicationInfoService>();
        builder.RegisterType<CertificateService>().As<ICertificateService>();
        builder.RegisterType<InstanceService>().As<IInstanceService>();
        builder.RegisterType<UserService>().As<IUserService>();
        builder.RegisterType<InstanceActivityService>().As<IInstanceActivityService>();
        builder.RegisterType<AuditLogService>().As<IAuditLogService>();
        builder.RegisterType<BotflowVersionService>().As<IBotflowVersionService>();
        #endregion
    }
}
