using System;
using MireNix.ServiceManager.Managers;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Class used for stopping the target service.
    /// </summary>
    public class StopServiceStep : IConfigurationStep
    {
        private readonly ILogger<StopServiceStep> logger;

        private readonly IServiceManager serviceManager;

        /// <inheritdoc />
        public bool Vital { get; }

        /// <summary>
        /// Initializes a new instance of <see cref="StopServiceStep"/>.
        /// </summary>
        /// <param name="loggerFactory">Logger factory configured via dependency injection configuration.</param>
        /// <param name="serviceManager">Wrapper that implements the <see cref="System.ServiceProcess.ServiceController"/>.</param>
        public StopServiceStep(
            ILoggerFactory loggerFactory,
            IServiceManager serviceManager)
        {
            // Vital because later steps change bindings that must not be altered while the service
            // runs.
            this.Vital = true;
            this.logger = loggerFactory.CreateLogger<StopServiceStep>();
            this.serviceManager = serviceManager;
        }

        /// <summary>
        /// Revert state after failure.
        /// </summary>
        public void Down()
        {
            this.logger.LogInformation("Starting the service");
            // Rollback restarts the service; a failed restart is logged and not thrown, so the
            // remaining rollbacks still run.
            var result = this.serviceManager.TryStartService();
            this.logger.LogInformation("Service was" + (result.Success ? " " : " not ") + "started successfully: " + result.Message);
        }

        /// <summary>
        /// Switch service state to stopped.
        /// </summary>
        public void Up()
        {
            this.logger.LogInformation("Attempting to stop service");

            var result = this.serviceManager.TryStopService();
            if (!result.Success)
            {
                this.logger.LogInformation("Error stopping service");
                // Throwing is what makes the runner treat this vital step as failed and roll back.
                throw new InvalidOperationException($"Unable to stop service: {result.Message}");
            }
        }
    }
}
