/*
 * Registers BotConnectionLookupService with Autofac as the single shared
 * IBotConnectionLookupService for the whole container.
 */
using Autofac;

namespace FoxCentral.Web.SignalR
{
    public class SignalRModule : Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            _ = builder.RegisterType<BotConnectionLookupService>()
                  .As<IBotConnectionLookupService>()
                  .SingleInstance();
        }
    }
}
