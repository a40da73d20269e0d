using FoxCentral.Infrastructure.Common.Settings;

namespace MireNix.ServiceManager.Configuration
{
    /// <summary>
    /// Class used to interact with configuration.
    /// </summary>
    public interface IServiceManagerConfigurationProvider
    {
        /// <summary>
        /// Gets management configuration values strictly for the Service Manager executable.
        /// </summary>
        /// <returns>Strongly typed object with service manager configuration values.</returns>
        ServiceManagerConfiguration GetServiceManageConfiguration();

        /// <summary>
        /// Gets the ConfigurationManagementTarget being used to change target configuration for the RPA shared service.
        /// </summary>
        /// <returns>Configuration management target.</returns>
        ConfigurationManagementTarget GetSharedServiceConfigurationTargets();

        /// <summary>
        /// Gets the registry configuration data.
        /// </summary>
        /// <returns>Strongly typed configuration data.</returns>
        RpaRegistryPathConfiguration GetRegistryConfiguration();
    }
}
