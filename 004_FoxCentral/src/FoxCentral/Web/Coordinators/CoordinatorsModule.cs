/*
 * Registers the three coordinator classes with Autofac so that each is resolved through its
 * interface, using Autofac's default per-dependency lifetime.
 */
using Autofac;

namespace FoxCentral.Web.Coordinators
{
    public class CoordinatorsModule : Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterType<JobDataCoordinator>().As<IJobDataCoordinator>();
            builder.RegisterType<WorkCoordinator>().As<IWorkCoordinator>();
            builder.RegisterType<NwcRetryCoordinator>().As<INwcRetryCoordinator>();

        }
    }
}
