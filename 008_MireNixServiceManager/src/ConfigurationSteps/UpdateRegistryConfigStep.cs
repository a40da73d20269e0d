/*
 * Keeps four string values (url, port, ip, thumbprint) under a registry key built from the
 * configured manufacturer and app names. Up writes them from NewConfiguration, and Down writes the
 * same four names from OldConfiguration, overwriting everything Up set. The path settings are read
 * once in the constructor but checked each time the key path is built. Missing names therefore
 * surface as exceptions from Up or Down, not from construction.
 */
using System;
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.Configuration;
using MireNix.ServiceManager.Configuration;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Class used to update the registry to match current service config.
    /// </summary>
    public class UpdateRegistryConfigStep : IConfigurationStep
    {
        /// <summary>
        /// These value names are shared by Up and Down, so a rollback touches exactly the values
        /// the forward step wrote.
        /// </summary>
        private const string PortKeyValueName = "port";
        private const string UrlKeyValueName = "url";
        private const string IpKeyValueName = "ip";
        private const string ThumbprintKeyValueName = "thumbprint";
        private const string Wow6432Node = @"Software\WOW6432Node";

        private readonly IServiceRestartConfiguration restartConfiguration;
        private readonly IRegistryWrapper registryWrapper;

        /// <summary>
        /// This is a snapshot taken in the constructor; later changes to the configuration source
        /// are not seen by this instance.
        /// </summary>
        private readonly FoxCentral.Infrastructure.Common.Settings.RpaRegistryPathConfiguration registryPathConfig;
        private readonly ILogger<UpdateRegistryConfigStep> logger;

        /// <inheritdoc />
        public bool Vital { get; }

        /// <summary>
        /// Initializes a new instance of <see cref="UpdateRegistryConfigStep"/>.
        /// </summary>
        /// <param name="restartConfiguration">Provides configuration for all restart steps.</param>
        /// <param name="configProvider">Service providing key/value pairs for strongly typed config object.</param>
        /// <param name="loggerFactory">Logger factory configured via dependency injection configuration.</param>
        /// <param name="registryWrapper"><see cref="IRegistryWrapper"/> wrapper for native registry interactions.</param>
        public UpdateRegistryConfigStep(
            IServiceRestartConfiguration restartConfiguration,
            IServiceManagerConfigurationProvider configProvider,
            ILoggerFactory loggerFactory,
            IRegistryWrapper registryWrapper)
        {
            this.restartConfiguration = restartConfiguration ?? throw new ArgumentNullException(nameof(restartConfiguration));
            // The provider is only used inside the constructor to read the path settings, so it is
            // not stored.
            configProvider = configProvider ?? throw new ArgumentNullException(nameof(configProvider));
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            this.registryWrapper = registryWrapper ?? throw new ArgumentNullException(nameof(registryWrapper));

            // The step is vital, so a failure here counts toward rolling back the configuration
            // run.
            this.Vital = true;

            this.registryPathConfig = configProvider.GetRegistryConfiguration();
            this.logger = loggerFactory.CreateLogger<UpdateRegistryConfigStep>();
        }

        /// <summary>
        /// Perform step actions.
        /// </summary>
        public void Up()
        {
            this.logger.LogDebug("Updating the registry values");

            // The path is built before any write, so a missing manufacturer or app name throws
            // before the registry is changed.
            string rpaBaseKeyPath = this.GetRpaBaseRegistryKeyPath();

            this.logger.LogDebug("Setting url to " + this.restartConfiguration.NewConfiguration.ServiceUrl);
            this.registryWrapper.SetStringValue(rpaBaseKeyPath, UrlKeyValueName, this.restartConfiguration.NewConfiguration.ServiceUrl);

            this.logger.LogDebug($"Setting {PortKeyValueName} to {this.restartConfiguration.NewConfiguration.ServicePort}");
            // The port is stored as a string value, not a number; for example, 8443 is written as
            // "8443".
            this.registryWrapper.SetStringValue(rpaBaseKeyPath, PortKeyValueName, this.restartConfiguration.NewConfiguration.ServicePort.ToString());

            this.logger.LogDebug("Setting ip to " + this.restartConfiguration.NewConfiguration.ServiceIpAddress);
            this.registryWrapper.SetStringValue(rpaBaseKeyPath, IpKeyValueName, this.restartConfiguration.NewConfiguration.ServiceIpAddress);

            this.logger.LogDebug("Setting thumbprint to " + this.restartConfiguration.NewConfiguration.HttpsCertificateThumbprint);
            // The thumbprint is written as given, with no check here for null or empty.
            this.registryWrapper.SetStringValue(rpaBaseKeyPath, ThumbprintKeyValueName, this.restartConfiguration.NewConfiguration.HttpsCertificateThumbprint);
        }

        /// <summary>
        /// Perform step revert actions.
        /// </summary>
        public void Down()
        {
            // Values are restored in the same order as Up. If one write throws, the values after
            // it keep whatever Up wrote.
            string rpaBaseKeyPath = this.GetRpaBaseRegistryKeyPath();

            this.logger.LogDebug("Setting url to " + this.restartConfiguration.OldConfiguration.ServiceUrl);
            this.registryWrapper.SetStringValue(rpaBaseKeyPath, UrlKeyValueName, this.restartConfiguration.OldConfiguration.ServiceUrl);

            this.logger.LogDebug($"Setting {PortKeyValueName} to {this.restartConfiguration.OldConfiguration.ServicePort}");
            this.registryWrapper.SetStringValue(rpaBaseKeyPath, PortKeyValueName, this.restartConfiguration.OldConfiguration.ServicePort.ToString());

            this.logger.LogDebug("Setting ip to " + this.restartConfiguration.OldConfiguration.ServiceIpAddress);
            this.registryWrapper.SetStringValue(rpaBaseKeyPath, IpKeyValueName, this.restartConfiguration.OldConfiguration.ServiceIpAddress);

            this.logger.LogDebug("Setting thumbprint to " + this.restartConfiguration.OldConfiguration.HttpsCertificateThumbprint);
            this.registryWrapper.SetStringValue(rpaBaseKeyPath, ThumbprintKeyValueName, this.restartConfiguration.OldConfiguration.HttpsCertificateThumbprint);
        }

        /// <summary>
        /// Get url of where to store the things.
        /// </summary>
        /// <returns>Path for registry structure.</returns>
        private string GetRpaBaseRegistryKeyPath()
        {
            // Null, empty and whitespace-only values all count as missing. The
            // ArgumentNullException carries no parameter name.
            if (string.IsNullOrWhiteSpace(this.registryPathConfig.Manufacturer))
            {
                throw new ArgumentNullException();
            }

            if (string.IsNullOrWhiteSpace(this.registryPathConfig.AppName))
            {
                throw new ArgumentNullException();
            }

            // For example, Manufacturer "M" and AppName "A" give the path
            // Software\WOW6432Node\M\A.
            return $"{UpdateRegistryConfigStep.Wow6432Node}\\{this.registryPathConfig.Manufacturer}\\{this.registryPathConfig.AppName}";
        }
    }
}
