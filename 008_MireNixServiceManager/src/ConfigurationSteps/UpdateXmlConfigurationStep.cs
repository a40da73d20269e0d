using FoxCentral.Infrastructure.Configuration;
using MireNix.ServiceManager.Configuration;
using MireNix.ServiceManager.Helpers;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Class used to manage the updates to the XML settings file.
    /// </summary>
    public class UpdateXmlConfigurationStep : IConfigurationStep
    {
        private readonly IServiceRestartConfiguration restartConfig;
        private readonly IXmlFileHelper xmlFileHelper;
        private readonly ConfigurationManagementTarget sharedServiceConfigurationTargets;
        private readonly ILogger<UpdateXmlConfigurationStep> logger;

        /// <inheritdoc />
        public bool Vital { get; }

        /// <summary>
        /// Initializes a new instance of <see cref="UpdateXmlConfigurationStep"/>.
        /// </summary>
        /// <param name="restartConfig">Provides configuration for all restart steps.</param>
        /// <param name="configProvider">Service providing key/value pairs for strongly typed config object.</param>
        /// <param name="loggerFactory">Logger factory configured via dependency injection configuration.</param>
        /// <param name="xmlFileHelper">Helper class for manipulating XML configuration files.</param>
        public UpdateXmlConfigurationStep(
            IServiceRestartConfiguration restartConfig,
            IServiceManagerConfigurationProvider configProvider,
            ILoggerFactory loggerFactory,
            IXmlFileHelper xmlFileHelper)
        {
            // Vital, so a failed XML write rolls back the steps already run.
            this.Vital = true;
            this.restartConfig = restartConfig;
            this.xmlFileHelper = xmlFileHelper;
            this.sharedServiceConfigurationTargets = configProvider.GetSharedServiceConfigurationTargets();
            this.logger = loggerFactory.CreateLogger<UpdateXmlConfigurationStep>();
        }

        /// <summary>
        /// Perform revert actions.
        /// </summary>
        public void Down()
        {
            string hostingUrl = "https://" + this.restartConfig.OldConfiguration.ServiceUrl + ":" + this.restartConfig.OldConfiguration.ServicePort.ToString();
            // Without an old URL there is nothing sensible to restore, so the revert is skipped
            // rather than writing an empty value.
            if (string.IsNullOrEmpty(this.restartConfig.OldConfiguration.ServiceUrl))
            {
                this.logger.LogWarning("Unable to revert XML configuration for RPA Central, no service URL set");
                return;
            }

            this.logger.LogDebug("Reverting the xml config for service host");
            this.logger.LogDebug("hosting URL = " + hostingUrl);
            this.logger.LogDebug("filepath = " + this.sharedServiceConfigurationTargets.SettingsFilePath);
            this.xmlFileHelper.MapObjectToXmlInnerText(this.sharedServiceConfigurationTargets, this.restartConfig.OldConfiguration);
        }

        /// <summary>
        /// Perform step forward actions.
        /// </summary>
        public void Up()
        {
            string hostingUrl = "https://" + this.restartConfig.NewConfiguration.ServiceUrl + ":" + this.restartConfig.NewConfiguration.ServicePort.ToString();

            this.logger.LogDebug("Updating the xml config for service host");
            this.logger.LogDebug("new Url = " + hostingUrl);
            this.logger.LogDebug("filepath = " + this.sharedServiceConfigurationTargets.SettingsFilePath);

            // Node values come from the configuration object's properties matched against the
            // target XPaths, not from hostingUrl, which is only logged.
            this.xmlFileHelper.MapObjectToXmlInnerText(this.sharedServiceConfigurationTargets, this.restartConfig.NewConfiguration);
        }
    }
}
