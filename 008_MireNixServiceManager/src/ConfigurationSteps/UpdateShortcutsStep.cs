using System;
using System.IO;
using FoxCentral.Infrastructure.Configuration;
using MireNix.ServiceManager.Configuration;
using MireNix.ServiceManager.ConfigurationSteps;
using MireNix.ServiceManager.Helpers;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Class used for updating the shortcuts to match current configuration.
    /// </summary>
    public class UpdateShortcutsStep : IConfigurationStep
    {
        /// <summary>
        /// This is read once in the constructor; ProductName and ManufacturerName supply the .lnk
        /// file names and folder.
        /// </summary>
        private readonly ServiceManagerConfiguration serviceManagerConfig;
        private readonly IServiceRestartConfiguration restartConfig;
        private readonly IShortcutFileHelper shortcutFileHelper;
        private readonly ILogger<UpdateShortcutsStep> logger;

        /// <inheritdoc />
        public bool Vital { get; }

        /// <summary>
        /// Initializes a new instance of <see cref="UpdateShortcutsStep"/>.
        /// </summary>
        /// <param name="restartConfig">Provides configuration for all restart steps.</param>
        /// <param name="configProvider">Service providing key/value pairs for strongly typed config object.</param>
        /// <param name="loggerFactory">Logger factory configured via dependency injection configuration.</param>
        /// <param name="shortcutFileHelper">Custom shortcut file helper class.</param>
        public UpdateShortcutsStep(
            IServiceRestartConfiguration restartConfig,
            IServiceManagerConfigurationProvider configProvider,
            ILoggerFactory loggerFactory,
            IShortcutFileHelper shortcutFileHelper)
        {
            // The step is non-vital, so a failure here is not meant to trigger a rollback.
            this.Vital = false;
            this.serviceManagerConfig = configProvider.GetServiceManageConfiguration();
            this.restartConfig = restartConfig;
            this.shortcutFileHelper = shortcutFileHelper;
            this.logger = loggerFactory.CreateLogger<UpdateShortcutsStep>();
        }

        /// <summary>
        /// Perform revert actions.
        /// </summary>
        public void Down()
        {
            this.logger.LogInformation("Updating the shortcuts for RPA Central");

            string hostingUrl = "https://" + this.restartConfig.OldConfiguration.ServiceUrl + ":" + this.restartConfig.OldConfiguration.ServicePort.ToString();
            this.ChangeShortcutTargets(hostingUrl);
        }

        /// <summary>
        /// Perform step forward actions.
        /// </summary>
        public void Up()
        {
            this.logger.LogInformation("Updating the shortcuts for RPA Central");

            string hostingUrl = "https://" + this.restartConfig.NewConfiguration.ServiceUrl + ":" + this.restartConfig.NewConfiguration.ServicePort.ToString();
            this.ChangeShortcutTargets(hostingUrl);
        }

        private void ChangeShortcutTargets(string hostingUrl)
        {
            // These are the all-users (common) folders, not the current user's, so the shortcuts
            // changed are the machine-wide ones.
            string desktopDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory);
            string programsDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu);

            string desktopShortcutPath = Path.Combine(desktopDirectory, this.serviceManagerConfig.ProductName + ".lnk");
            // This gives {CommonStartMenu}\Programs\{ManufacturerName}\{ProductName}.lnk, while
            // the desktop shortcut sits directly in the common desktop folder.
            string startMenuShortcutPath = Path.Combine(programsDirectory, "Programs", this.serviceManagerConfig.ManufacturerName, this.serviceManagerConfig.ProductName + ".lnk");
            // Each shortcut has its own try block, so a desktop failure still lets the Start Menu
            // update run.
            try
            {
                this.shortcutFileHelper.UpdateShortcutFileUrl(desktopShortcutPath, hostingUrl);
            }
            catch (Exception e)
            {
                // Only the exception message is logged; the exception itself is swallowed.
                this.logger.LogError("Error updating desktop shortcut: " + e.Message);
            }

            try
            {
                this.shortcutFileHelper.UpdateShortcutFileUrl(startMenuShortcutPath, hostingUrl);
            }
            catch (Exception e)
            {
                this.logger.LogError("Error updating start menu shortcut: " + e.Message);
            }
        }
    }
}
