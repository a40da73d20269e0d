using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.Configuration;
using Microsoft.Extensions.Configuration;

namespace MireNix.ServiceManager.Configuration
{
    /// <summary>
    /// Service that fetches configuration specific to the service manager.
    /// </summary>
    public class ServiceManagerConfigurationProvider : IServiceManagerConfigurationProvider, IPowershellConfigurationProvider
    {
        // Common interface for getting key/value pairs
        private readonly IConfiguration config;

        /// <summary>
        /// Creates a new instance of <see cref="ServiceManagerConfigurationProvider" />.
        /// </summary>
        /// <param name="config">Key/value pair configuration provider.</param>
        public ServiceManagerConfigurationProvider(IConfiguration config)
        {
            // The configuration is read on every call rather than cached, so each getter reflects
            // the current state of the sources.
            this.config = config;
        }

        /// <summary>
        /// Gets management configuration values strictly for the Service Manager executable.
        /// </summary>
        /// <returns>Strongly typed object with service manager configuration values.</returns>
        public ServiceManagerConfiguration GetServiceManageConfiguration()
        {
            // Returns null when the section is absent; callers that bind it in their constructors
            // receive that null.
            return this.config.GetSection("ServiceManagerConfiguration").Get<ServiceManagerConfiguration>();
        }

        /// <summary>
        /// Gets the ConfigurationManagementTarget being used to change target configuration for the RPA shared service.
        /// </summary>
        /// <returns>Configuration management target.</returns>
        public ConfigurationManagementTarget GetSharedServiceConfigurationTargets()
        {
            return this.config.GetSection("SharedServiceConfigurationTargets").Get<ConfigurationManagementTarget>();
        }

        /// <inheritdoc />
        public string GetPowershellExePath()
        {
            // Bound as a plain string from a top-level key; null when the key is missing.
            return this.config.GetSection("PowershellExePath").Get<string>();
        }

        /// <inheritdoc />
        public RpaRegistryPathConfiguration GetRegistryConfiguration()
        {
            // Used to build the registry key path; Manufacturer and AppName must both be non-blank
            // or the registry step throws.
            return this.config.GetSection("RpaRegistryPathConfiguration").Get<RpaRegistryPathConfiguration>();
        }
    }
}
