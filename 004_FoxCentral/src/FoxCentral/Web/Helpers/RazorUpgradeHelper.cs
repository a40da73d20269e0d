/*
 * Brings job botflow data in line after the Razor upgrade. When the job botflow service reports
 * that botflows still need updating, it removes datasets and bot machines. For Bot or Standard
 * licenses it also removes schedules and unpublishes botflows, then marks all botflows as updated.
 * Creating jobs for unattached botflows and setting LastPublished run on every call. Each step
 * logs and rethrows its failure, which stops the sequence.
 */
using Microsoft.Extensions.Logging;

using FoxCentral.Web.Services;
using FoxCentral.Infrastructure.Services;

namespace FoxCentral.Web.Helpers;

public class RazorUpgradeHelper : IRazorUpgradeHelper
{
    private readonly IJobBotflowService jobBotflowService;
    private readonly ILicenseRulesService licenseRulesService;
    private readonly ILogger<RazorUpgradeHelper> logger;

    public RazorUpgradeHelper(
        IJobBotflowService jobBotflowService,
        ILicenseRulesService licenseRulesService,
        ILoggerFactory loggerFactory
    )
    {
        this.jobBotflowService = jobBotflowService ?? throw new ArgumentNullException(nameof(jobBotflowService));
        this.licenseRulesService = licenseRulesService ?? throw new ArgumentNullException(nameof(licenseRulesService));
        this.logger = (loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory))).CreateLogger<RazorUpgradeHelper>();
    }

    public async Task ResolveDBDifferencesForRazorUpgrade()
    {
        bool jobBotflowsNeedUpdate = await jobBotflowService.DoJobBotflowsNeedToBeUpdatedForRazorUpgrade();
        if (jobBotflowsNeedUpdate)
        {
            try
            {
                // Passes true here, whereas the license change handlers pass false to the same
                // method.
                await jobBotflowService.RemoveDatasetFromJobBotflows(true);
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to remove data sets from botflows. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }

            try
            {
                await jobBotflowService.RemoveBotMachineFromJobBotflows();
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to remove bot machines from botflows. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }

            // Read once so the same value both chooses the branch and becomes the unpublish flag.
            // Standard passes true and Bot passes false, while other editions skip schedule
            // removal and unpublishing entirely.
            bool isLicenseStandardEdition = licenseRulesService.IsStandardEdition();

            if (licenseRulesService.IsBotEdition() || isLicenseStandardEdition)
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
                    await jobBotflowService.UnpublishJobBotflowsAndEnsureOnlyOneBotAssigned(isLicenseStandardEdition);
                }
                catch (Exception ex)
                {
                    logger.LogError($"Failed to unpublish botflows for bot or standard edition. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                    throw;
                }
            }

            // Marking comes last inside the branch, so it only runs after every earlier step in
            // the branch succeeded.
            try
            {
                await jobBotflowService.MarkAllJobBotflowAsUpdatedAfterRazorUpgrade();
            }
            catch (Exception ex)
            {
                logger.LogError($"Failed to mark job botflows as updated after Razor upgrade. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
                throw;
            }
        }

        // These steps sit outside the update check and run even when no botflows needed updating.
        try
        {
            await jobBotflowService.CreateJobForUnattachedBotflows();
        }
        catch (Exception ex)
        {
            logger.LogError($"Failed to create jobs for unattached botflows. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
            throw;
        }

        try
        {
            await jobBotflowService.SetBotflowsLastPublished();
        }
        catch (Exception ex)
        {
            logger.LogError($"Failed to set LastPublished for botflows. Error: {ex.Message} {Environment.NewLine} {ex.StackTrace}");
            throw;
        }
    }
}
