/*
 * Runs a one-time job botflow name migration, guarded by a flag kept by the application info
 * service. When the flag says names need updating, it first updates stale job botflow names and
 * then handles jobs whose source botflow was deleted. It records the update as done only after
 * both steps complete.
 */
using FoxCentral.Web.Services;

namespace FoxCentral.Web.Helpers
{
    public class BotflowNameUpgradeHelper : IBotflowNameUpgradeHelper
    {
        private readonly IJobBotflowService jobBotflowService;
        private readonly IApplicationInfoService applicationInfoService;
        private readonly ILogger<BotflowNameUpgradeHelper> logger;

        public BotflowNameUpgradeHelper(
            IJobBotflowService jobBotflowService,
            IApplicationInfoService applicationInfoService,
            ILoggerFactory loggerFactory)
        {
            this.jobBotflowService = jobBotflowService ?? throw new ArgumentNullException(nameof(jobBotflowService));
            this.applicationInfoService = applicationInfoService ?? throw new ArgumentNullException(nameof(applicationInfoService));

            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            this.logger = loggerFactory.CreateLogger<BotflowNameUpgradeHelper>();
        }

        public async Task ResolveDBDifferencesForBotflowNameUpgrade()
        {
            bool namesNeedUpdate = await this.applicationInfoService.DoJobBotflowNamesNeedToBeUpdated();
            if (namesNeedUpdate)
            {
                // update names that need to be updated
                await this.jobBotflowService.UpdateNamesThatNeedToBeUpdated();

                // update names when the original botflow has been deleted
                await this.jobBotflowService.UpdateDeletedBotflows();

                // Set last, so if either update throws the flag stays unset and the migration runs
                // again on the next call.
                await this.applicationInfoService.SetNamesHaveBeenUpdated();
            }
        }
    }
}
