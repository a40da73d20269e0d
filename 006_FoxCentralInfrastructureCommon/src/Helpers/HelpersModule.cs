/*
 * Autofac module mapping IRegistryHelper and IDatabaseHelper to their implementations, using
 * Autofac's default of a new instance per resolution.
 */
using Autofac;

namespace FoxCentral.Infrastructure.Common.Helpers
{
    public class HelpersModule : Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterType<RegistryHelper>().As<IRegistryHelper>();
            builder.RegisterType<DatabaseHelper>().As<IDatabaseHelper>();
        }
    }
}
