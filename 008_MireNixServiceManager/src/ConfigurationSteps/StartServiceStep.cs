using MireNix.ServiceManager.Managers;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Class used for starting the target service.
    /// </summary>
    public class StartServiceStep : IConfigurationStep
    {
        private readonly ILogger<StartServiceStep> logger;

        private readonly IServiceManager serviceManager;

        /// <inheritdoc />
        public bool Vital { get; }

        /// <summary>
        /// Initializes a new instance of <see cref="StartServiceStep"/>.
        /// </summary>
        /// <param name="loggerFactory">Logger factory configured via dependency injection configuration.</param>
        /// <param name="serviceManager">Wrapper that implements the <see cref="System.ServiceProcess.ServiceController"/>.</param>
        public StartServiceStep(
            ILoggerFactory loggerFactory,
            IServiceManager serviceManager)
        {
            this.Vital = false;
            this.logger = loggerFactory.CreateLogger<StartServiceStep>();
            this.serviceManager = serviceManager;
        }

        /// <summary>
        /// Revert state after failure.
        /// </summary>
        public void Down()
        {
            // Nothing is undone here; the message only points the operator to a manual start.
            this.logger.LogInformation("Failed to start RPA Central. Please check for other error logs or try starting it manually in services");
        }

        /// <summary>
        /// Switch service state to started.
        /// </summary>
        public void Up()
        {
            // Up to three attempts are made; the loop stops on the first success.
            bool success = false;
            int i = 0;
            while (!success && i < 3)
            {
                this.logger.LogInformation($"Starting the service attempt {i + 1} of 3");
                var result = this.serviceManager.TryStartService();
                this.logger.LogInformation("Service was" + (result.Success ? " " : " not ") + "started successfully: " + result.Message);
                if (result.Success)
                {
                    success = true;
                }
                else
                {
                    // The counter rises only on failure, so a success ends the loop before a
                    // fourth attempt.
                    i++;
                }
            }
        }
    }
}
