/*
 * A Quartz job that refreshes product key metadata and then, if a licensing API key is configured,
 * syncs bots and botflows to the licensing API. The metadata refresh comes first and runs even
 * when the sync is later skipped. Overlapping runs are disallowed. An exception from either step
 * is logged as an error and not rethrown.
 */
using System.Runtime.Versioning;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web.Services.Licensing;
using Microsoft.Extensions.Logging;
using Quartz;

namespace FoxCentral.Web.SystemJobs.License;

[DisallowConcurrentExecution]
public class LicenseInfoUpdateJob : IJob
{
    private readonly IProductKeyMetadataAccessor productKeyMetadataAccessor;
    private readonly LicensingSyncService licensingSyncService;
    private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
    private readonly ILogger<LicenseInfoUpdateJob> logger;

    public LicenseInfoUpdateJob(
        IProductKeyMetadataAccessor productKeyMetadataAccessor,
        LicensingSyncService licensingSyncService,
        ILicenseAPIKeyProvider licenseApiKeyProvider,
        ILoggerFactory loggerFactory)
    {
        this.productKeyMetadataAccessor = productKeyMetadataAccessor ?? throw new ArgumentNullException(nameof(productKeyMetadataAccessor));
        this.licensingSyncService = licensingSyncService ?? throw new ArgumentNullException(nameof(licensingSyncService));
        this.licenseApiKeyProvider = licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
        this.logger = loggerFactory is null ? throw new ArgumentNullException(nameof(loggerFactory)) : loggerFactory.CreateLogger<LicenseInfoUpdateJob>();
    }

    /// <summary>
    /// Marked Windows-only, so the platform compatibility analyzer warns about calls to this method
    /// from code that is not restricted to Windows.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public async Task Execute(IJobExecutionContext context)
    {
        try
        {
            logger.LogInformation("LicenseInfoUpdateJob triggered.");

            await productKeyMetadataAccessor.UpdateProductKeyInformation();

            // A missing key only skips the sync. The metadata refresh above has already completed
            // by this point.
            if (!licenseApiKeyProvider.IsSet())
            {
                logger.LogWarning("Licensing API key is not set; skipping sync.");
                return;
            }

            // The provider's value is stored as apiBaseUrl and passed as the first argument to
            // SyncAllAsync.
            var apiBaseUrl = licenseApiKeyProvider.GetAPIKey();
            logger.LogInformation("Syncing bots and botflows to Licensing API...");

            // Passes the Quartz cancellation token, so a scheduler shutdown can interrupt the
            // sync. The resulting cancellation exception is caught and logged below like any other
            // failure.
            await licensingSyncService.SyncAllAsync(apiBaseUrl, context.CancellationToken).ConfigureAwait(false);

            logger.LogInformation("Licensing sync completed successfully.");
        }
        catch (Exception ex)
        {
            logger.LogError(ex, "Unable to complete job 'LicenseInfoUpdateJob'");
        }
    }
}
