/*
 * Registers each helper class with Autofac so that consumers receive it through its interface.
 * Seven of them (the six at the top plus BotHelper) are single instances shared by every consumer.
 * The rest use Autofac's default lifetime, so every resolution builds a new object.
 */
using Autofac;

namespace FoxCentral.Web.Helpers
{
    /// <summary>
    /// Autofac module for the Helpers library.
    /// 
    /// Register a dependency by adding its service interface and its concrete helper class to the abilities here.
    /// </summary>
    public class HelpersModule : Module
    {
        /// <summary>
        /// Load helper classes.
        /// </summary>
        protected override void Load(ContainerBuilder builder)
        {
            // SingleInstance makes the container create one object on first resolution and return
            // that same object afterwards, so any state these helpers hold is shared by all their
            // consumers.
            builder.RegisterType<JobHelper>().As<IJobHelper>().SingleInstance();
            builder.RegisterType<WorkHelper>().As<IWorkHelper>().SingleInstance();
            builder.RegisterType<ScheduleHelper>().As<IScheduleHelper>().SingleInstance();
            builder.RegisterType<BotflowContentHelper>().As<IBotflowContentHelper>().SingleInstance();
            builder.RegisterType<JobInstanceHelper>().As<IJobInstanceHelper>().SingleInstance();
            builder.RegisterType<RootAdminCheckingHelper>().As<IRootAdminCheckingHelper>().SingleInstance();
            // No lifetime is given, so Autofac's default instance-per-dependency applies: each
            // consumer that is resolved gets its own ActiveDirectoryContextHelper, even though the
            // lines around it are singletons.
            builder.RegisterType<ActiveDirectoryContextHelper>().As<IActiveDirectoryContextHelper>();
            builder.RegisterType<BotHelper>().As<IBotHelper>().SingleInstance();
            // From here to the end none is a singleton, so each injection creates a fresh helper
            // object.
            builder.RegisterType<JobBotflowHelper>().As<IJobBotflowHelper>();
            builder.RegisterType<BotDownloadHelper>().As<IBotDownloadHelper>();
            builder.RegisterType<InstanceHelper>().As<IInstanceHelper>();
            builder.RegisterType<RazorUpgradeHelper>().As<IRazorUpgradeHelper>();
            builder.RegisterType<LicenseChangeHelper>().As<ILicenseChangeHelper>();
            builder.RegisterType<BotVersionHelper>().As<IBotVersionHelper>();
            builder.RegisterType<DomainHelper>().As<IDomainHelper>();
            builder.RegisterType<DatasetHelper>().As<IDatasetHelper>();
            builder.RegisterType<InstanceActivityHelper>().As<IInstanceActivityHelper>();
            builder.RegisterType<BotflowNameUpgradeHelper>().As<IBotflowNameUpgradeHelper>();
            builder.RegisterType<ProductVersionHelper>().As<IProductVersionHelper>();
            builder.RegisterType<StartupFlagsHelper>().As<IStartupFlagsHelper>();
        }
    }
}
