/*
 * Watches for license edition downgrades and prepares the database for them. Each period it reads
 * the product key metadata and compares its edition with the snapshot from the previous pass.
 * Enterprise to bot, enterprise to standard and standard to bot each run the matching
 * ILicenseChangeHelper method in a new DI scope. The new edition is then stored through the
 * application info service. The snapshot is replaced only after a pass ends without an exception,
 * so a failed handler or update is tried again on the next pass.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Services;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;

namespace FoxCentral.Web.BackgroundServices;

public class LicenseChangeDetector : BackgroundService
{
    /// <summary>
    /// These ids are compared with ProductKeyMetadata.EditionId to tell which edition the old and
    /// new snapshots hold.
    /// </summary>
    private const int EnterpriseEditionId = 300;
    private const int StandardEditionId = 301;
    private const int BotEditionId = 302;

    private readonly IProductKeyMetadataAccessor productKeyMetadataAccessor;
    private readonly IServiceProvider services;
    private readonly LicenseChangeDetectorSettings licenseChangeDetectorSettings;
    private readonly IApplicationInfoService applicationInfoService;
    private readonly ILogger<LicenseChangeDetector> logger;

    /// <summary>
    /// This is the baseline for the next comparison. It is set in the constructor and then at the
    /// end of each pass that does not fail.
    /// </summary>
    private ProductKeyMetadata currentProductKeyMetaData { get; set; }

    public LicenseChangeDetector(
        IProductKeyMetadataAccessor productKeyMetadataAccessor,
        IServiceProvider services,
        LicenseChangeDetectorSettings licenseChangeDetectorSettings,
        IApplicationInfoService applicationInfoService,
        ILoggerFactory loggerFactory)
    {
        this.productKeyMetadataAccessor = productKeyMetadataAccessor ?? throw new ArgumentNullException(nameof(productKeyMetadataAccessor));
        this.services = services ?? throw new ArgumentNullException(nameof(services));
        this.licenseChangeDetectorSettings = licenseChangeDetectorSettings ?? throw new ArgumentNullException(nameof(licenseChangeDetectorSettings));
        this.applicationInfoService = applicationInfoService ?? throw new ArgumentNullException(nameof(applicationInfoService));
        loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        this.logger = loggerFactory.CreateLogger<LicenseChangeDetector>();

        // assume the productKeyMetadataAccessor has been updated before it is accessed
        this.currentProductKeyMetaData = this.productKeyMetadataAccessor.GetProductKeyInformation();
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // run this loop until the process is ended per Cancellation Token
        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                var newProductKeyMetaData = this.productKeyMetadataAccessor.GetProductKeyInformation();
                // A null snapshot on either side skips the check. A null read still becomes the
                // baseline at the end of the pass, so a change that spans that read is not
                // handled.
                if (this.currentProductKeyMetaData?.EditionId == EnterpriseEditionId && newProductKeyMetaData != null)
                {
                    // Any edition other than enterprise reaches the edition update below. Only bot
                    // and standard also run a database handler.
                    if (newProductKeyMetaData.EditionId != EnterpriseEditionId)
                    {
                        if (newProductKeyMetaData.EditionId == BotEditionId)
                        {
                            this.logger.LogWarning("License type has changed from Enterprise to Bot edition. Some database updates are going to be executed.");
                            // Each handler gets its own scope, so the scoped services it resolves
                            // are disposed once it finishes.
                            using (var scope = this.services.CreateScope())
                            {
                                var licenseChangeHandler = scope.ServiceProvider.GetRequiredService<ILicenseChangeHelper>();
                                await licenseChangeHandler.HandleEnterpriseToBotEdition();
                            }
                        }

                        if (newProductKeyMetaData.EditionId == StandardEditionId)
                        {
                            this.logger.LogWarning("License type has changed from Enterprise to Standard edition. Some database updates are going to be executed.");
                            using (var scope = this.services.CreateScope())
                            {
                                var licenseChangeHandler = scope.ServiceProvider.GetRequiredService<ILicenseChangeHelper>();
                                await licenseChangeHandler.HandleEnterpriseToStandardEdition();
                            }
                        }

                        // This runs only after the handler finishes without an exception. A
                        // failure skips this update and the baseline assignment, so the next pass
                        // sees the same change again.
                        await this.applicationInfoService.UpdateLicenseEdition((int)newProductKeyMetaData.EditionId.Value);
                    }
                }

                // This is checked against the same old snapshot as the enterprise block, so at
                // most one of the two blocks can run in a pass. A move from standard to any
                // edition other than bot changes only the baseline.
                if (this.currentProductKeyMetaData?.EditionId == StandardEditionId && newProductKeyMetaData != null)
                {
                    if (newProductKeyMetaData.EditionId == BotEditionId)
                    {
                        this.logger.LogWarning("License type has changed from Standard to Bot edition. Some database updates are going to be executed.");
                        using (var scope = this.services.CreateScope())
                        {
                            var licenseChangeHandler = scope.ServiceProvider.GetRequiredService<ILicenseChangeHelper>();
                            await licenseChangeHandler.HandleStandardToBotEdition();
                        }

                        await this.applicationInfoService.UpdateLicenseEdition((int)newProductKeyMetaData.EditionId.Value);
                    }
                }

                this.currentProductKeyMetaData = newProductKeyMetaData;
            }
            catch (Exception ex)
            {
                this.logger.LogError($"Hosted service to detect license change encountered a failure: {ex.Message}", ex);
            }
            finally
            {
                // The delay sits in finally, so a failed pass still waits a full period. No token
                // is passed, so a stop request is seen only after the delay ends.
                await Task.Delay(this.licenseChangeDetectorSettings.MillisecondPeriod);
            }
        }
    }
}
