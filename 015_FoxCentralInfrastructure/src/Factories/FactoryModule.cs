/*
 * Autofac module that registers UserEventDataFactory as IUserEventDataFactory, using Autofac's
 * default lifetime of one instance per dependency.
 */
using Autofac;

namespace FoxCentral.Infrastructure.Factories
{

    public class FactoryModule : Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterType<UserEventDataFactory>().As<IUserEventDataFactory>();
        }
    }
}
