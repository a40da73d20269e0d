/*
 * Applies database clean-up when the product key's edition differs from the edition recorded in
 * the application state. DetectAndHandleLicenseChange reads both editions and runs a handler for
 * three downgrade pairs. Each handler calls job botflow service steps in a fixed order. The first
 * failure is logged and rethrown, so later steps are skipped and earlier ones stay applied.
 * UpdateLicenseEdition separately passes the key's edition to the application info service.
 */
using Microsoft.Extensions.Logging;

using FoxCentral.Web.Services;
using FoxCentral.Infrastructure.Providers;

namespace FoxCentral.Web.Helpers
{
    public class LicenseChangeHelper : ILicenseChangeHelper
    {
        /// <summary>
        /// Edition identifiers compared against both the stored license edition and the product
        /// key's edition.
        /// </summary>
        private const int EnterpriseEditionId = 300;
        private const int StandardEditionId = 301;
        private const int BotEditionId = 302;

        private readonly IJobBotflowService jobBotflowService;
        private readonly IProductKeyMetadataAccessor productKeyMetadataAccessor;
        private readonly IApplicationInfoService applicationInfoService;
        private readonly ILogger<LicenseChangeHelper> logger;

        public LicenseChangeHelper(
            IJobBotflowService jobBotflowService,
            IProductKeyMetadataAccessor productKeyMetadataAccessor,
            IApplicationInfoService applicationInfoService,
            ILoggerFactory loggerFactory
        )
        {
            this.jobBotflowService = jobBotflowService ?? throw new ArgumentNullException(nameof(jobBotflowService));
            this.productKeyMetadataAccessor = productKeyMetadataAccessor ?? throw new ArgumentNullException(nameof(productKeyMetadataAccessor));
            this.applicationInfoService = applicationInfoService ?? throw new ArgumentNullException(nameof(applicationInfoService));
            this.logger = (loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory))).CreateLogger<LicenseChangeHelper>();
        }

        /// <summary>
        /// Removes schedules, then datasets, then unpublishes botflows while keeping one bot
        /// assigned, passing false to both the dataset and unpublish steps. The bare throw keeps
        /// the original stack trace for callers.
        /// </summary>
        public async Task HandleEnterpriseToBotEdition()
        {
            try
            {
                await jobBotflowService.RemoveSchedules();
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to remove schedules. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }

            try
            {
                await jobBotflowService.RemoveDatasetFromJobBotflows(false);
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to remove datasets. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }

            try
            {
                await jobBotflowService.UnpublishJobBotflowsAndEnsureOnlyOneBotAssigned(false);
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to unpublish botflows for bot edition. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }
        }

        /// <summary>
        /// Runs the same first two steps as the Bot path; only the last step differs.
        /// </summary>
        public async Task HandleEnterpriseToStandardEdition()
        {
            try
            {
                await jobBotflowService.RemoveSchedules();
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to remove schedules. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }

            try
            {
                await jobBotflowService.RemoveDatasetFromJobBotflows(false);
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to remove datasets. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }

            try
            {
                // Unlike the Bot path, only botflows without a manual start are unpublished, and
                // the flag passed here is true.
                await jobBotflowService.UnpublishJobBotflowsThatHaveNoManualStartAndEnsureOnlyOneBotAssigned(true);
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to unpublish botflows for standard edition. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }
        }

        /// <summary>
        /// Schedules and datasets are left as they are; only the unpublish step runs.
        /// </summary>
        public async Task HandleStandardToBotEdition()
        {
            try
            {
                await jobBotflowService.UnpublishJobBotflowsAndEnsureOnlyOneBotAssigned(false);
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to unpublish botflows for bot edition. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }
        }

        /// <summary>
        /// Only downgrades from Enterprise to Bot or Standard, and from Standard to Bot, trigger
        /// work. The same edition, any other pair, or a missing product key does nothing. For
        /// example, a stored 300 with a key edition of 302 runs HandleEnterpriseToBotEdition.
        /// </summary>
        public async Task DetectAndHandleLicenseChange()
        {
            var applicationState = await applicationInfoService.GetApplicationState();
            // With no recorded state there is nothing to compare, so the method exits before
            // reading the product key.
            if (applicationState == null) return;

            var productKeyInfo = productKeyMetadataAccessor.GetProductKeyInformation();

            if (applicationState.LicenseEditionId == EnterpriseEditionId && productKeyInfo != null)
            {
                // A key whose edition is null matches neither comparison, so no handler runs.
                if(productKeyInfo.EditionId != EnterpriseEditionId && productKeyInfo.EditionId == BotEditionId)
                {
                    logger.LogWarning("License type has changed from Enterprise to Bot edition. Some database updates are going to be executed.");
                    await HandleEnterpriseToBotEdition();
                }
                else if(productKeyInfo.EditionId != EnterpriseEditionId && productKeyInfo.EditionId == StandardEditionId)
                {
                    logger.LogWarning("License type has changed from Enterprise to Standard edition. Some database updates are going to be executed.");
                    await HandleEnterpriseToStandardEdition();
                }
            }
            else if (applicationState.LicenseEditionId == StandardEditionId && productKeyInfo != null)
            {
                if(productKeyInfo.EditionId == BotEditionId)
                {
                    logger.LogWarning("License type has changed from Standard to Bot edition. Some database updates are going to be executed.");
                    await HandleStandardToBotEdition();
                }
            }
        }

        /// <summary>
        /// Does nothing when no product key information is available; otherwise sends the key's
        /// edition id.
        /// </summary>
        public async Task UpdateLicenseEdition()
        {
            var productKeyInfo = productKeyMetadataAccessor.GetProductKeyInformation();
            if (productKeyInfo != null)
                await applicationInfoService.UpdateLicenseEdition(productKeyInfo.EditionId.Value);
        }
    }
}
