/*
 * Works out the folder for event data, which is LocalApplicationData\Cytemex\Talon\<IsolationId>.
 * It creates that folder unless told not to. An empty isolation id is treated as a configuration
 * error, because every instance needs its own subfolder.
 */
using System;
using System.IO;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Exceptions;

namespace Cytemex.Analytics.Services.Client.Providers
{
    public class EventDataLocationProvider : IEventDataLocationProvider
    {
        internal readonly ITalonConfiguration TalonConfiguration;

        private readonly ILogger<EventDataLocationProvider> logger;

        public EventDataLocationProvider(ITalonConfiguration talonConfiguration, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(talonConfiguration), talonConfiguration);
            this.TalonConfiguration = talonConfiguration;
            this.logger = loggerFactory.CreateLogger<EventDataLocationProvider>();
        }

        public string GetFolderLocation(bool createIfNotExists = true)
        {
            this.logger.LogInformation("Getting folder location");
            var instanceId = this.TalonConfiguration.ClientSettings.IsolationId;
            // Guid.Empty means no isolation id was configured. Without it, every instance would
            // share one folder, so the call fails instead.
            if (instanceId == Guid.Empty)
            {
                this.logger.LogError("Failed to get folder location. The instance id is required.");
                throw new InvalidConfigurationException("The instance id is required");
            }

            // SpecialFolderOption.Create makes the base application data folder if it is missing.
            // The Uri wraps the combined path so that LocalPath can return it in the platform's
            // local form.
            var directory = new Uri(
                Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.Create),
                    "Cytemex",
                    "Talon",
                    instanceId.ToString()));
            // The returned string is this LocalPath, not DirectoryInfo.FullName, although the log
            // messages show FullName.
            var folderPath = directory.LocalPath;
            var directoryInfo = new DirectoryInfo(folderPath);

            // The non-short-circuit & evaluates both sides, but the result matches &&. When
            // createIfNotExists is false, the path is returned even if the folder does not exist.
            if (!directoryInfo.Exists & createIfNotExists)
            {
                this.logger.LogInformation("Directory " + directoryInfo.FullName + " not found, creating...");
                directoryInfo.Create();
                this.logger.LogInformation("Created directory: " + directoryInfo.FullName);
            }

            this.logger.LogInformation("Successfully got folder location: " + directoryInfo.FullName);
            return folderPath;
        }
    }
}
