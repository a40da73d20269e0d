/*
 * Registers PollyHttpRetryStrategyFactory as the IHttpRetryStrategyFactory implementation, so
 * resolving the interface gives three retries for the Default policy type.
 */
using Autofac;

using FoxCentral.Infrastructure.Strategies.Resilience.HttpClient;

namespace FoxCentral.Infrastructure.Strategies.Resilience
{
    public class ResilienceModule : Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterType<PollyHttpRetryStrategyFactory>().As<IHttpRetryStrategyFactory>();
        }
    }
}
