/*
 * Runs one-off startup updates gated by a bit field read from the application info service. When
 * the tested bit is clear, the schedule update runs and the flag is then recorded, so later
 * startups skip the update.
 */
using Microsoft.Extensions.Logging;

using FoxCentral.Web.Services;

namespace FoxCentral.Web.Helpers
{
    public class StartupFlagsHelper : IStartupFlagsHelper
    {
        private readonly IJobBotflowService jobBotflowService;
        private readonly IApplicationInfoService applicationInfoService;
        private readonly ILogger<StartupFlagsHelper> logger;

        public StartupFlagsHelper(
            IJobBotflowService jobBotflowService,
            IApplicationInfoService applicationInfoService,
            ILoggerFactory loggerFactory)
        {
            this.jobBotflowService = jobBotflowService ?? throw new ArgumentNullException(nameof(jobBotflowService));
            this.applicationInfoService = applicationInfoService ?? throw new ArgumentNullException(nameof(applicationInfoService));
            ArgumentNullException.ThrowIfNull(loggerFactory, nameof(loggerFactory));
            logger = loggerFactory.CreateLogger<StartupFlagsHelper>();
        }

        public async Task HandleUpdatesFromStartupFlags()
        {
            int startupFlags = await applicationInfoService.GetStartupFlags();

            // Tests bit 1 (value 2): flags of 0 or 1 give 0 and trigger the update, while 2 or 3
            // give 1 and skip it.
            if (((startupFlags >> 1)&1) == 0)
            {
                logger.LogDebug("Updating schedules with default time zone.");
                await jobBotflowService.UpdateSchedulesWithDefaultTimeZone();
                // This is called only after the schedule update completes, so an exception there
                // leaves the flag unrecorded and the update is tried again at the next startup.
                await applicationInfoService.UpdateStartupFlag(1);
            }
        }
    }
}
