/*
 * Declares one async restart method that takes a service manager configuration builder.
 */
using FoxCentral.Infrastructure.Configuration;

namespace FoxCentral.Web.Services
{
    public interface IRestartService
    {
        Task RestartRpaCentral(ServiceManagerConfigurationBuilder builder);
    }
}
