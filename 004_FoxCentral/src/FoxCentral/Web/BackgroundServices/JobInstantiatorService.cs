using System;
using System.Threading;
using System.Threading.Tasks;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Coordinators;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;

namespace FoxCentral.Web.BackgroundServices;

/// <summary>
/// Polls on a fixed period and asks the work coordinator to create job instances that became due
/// since the previous successful pass.
/// </summary>
public class JobInstantiatorService : BackgroundService
{
    private readonly JobInstantiatorSettings settings;
    private readonly IServiceProvider services;
    private readonly ILicenseRulesService licenseRulesService;
    private readonly IProductKeyMetadataAccessor productKeyMetadataAccessor;
    private readonly ILogger<JobInstantiatorService> logger;

    public JobInstantiatorService(
        IServiceProvider services,
        JobInstantiatorSettings settings,
        ILicenseRulesService licenseRulesService,
        IProductKeyMetadataAccessor productKeyMetadataAccessor,
        ILoggerFactory loggerFactory)
    {
        this.services = services ?? throw new ArgumentNullException(nameof(services));
        this.settings = settings ?? throw new ArgumentNullException(nameof(settings));
        this.licenseRulesService = licenseRulesService ?? throw new ArgumentNullException(nameof(licenseRulesService));
        this.productKeyMetadataAccessor = productKeyMetadataAccessor ?? throw new ArgumentNullException(nameof(productKeyMetadataAccessor));
        loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        this.logger = loggerFactory.CreateLogger<JobInstantiatorService>();

        // block here until the product key metadata is read to prevent processing jobs before the edition is configured
        // if an exception happens here, let it do a full application shutdown
        try
        {
            // Blocking here means the host never starts ExecuteAsync with unknown edition data; a
            // failure is logged and rethrown so startup aborts.
            this.productKeyMetadataAccessor.UpdateProductKeyInformation().GetAwaiter().GetResult();
        }
        catch (Exception)
        {
            this.logger.LogError("Failed to retrieve license information at start up.");
            throw;
        }

        // Seeds the window start, so the first pass only considers jobs due after construction.
        this.LastRunTime = DateTimeOffset.UtcNow;
    }

    private DateTimeOffset LastRunTime { get; set; }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // A startup failure is logged and the polling loop still starts, so queue population is
        // retried only by a restart.
        try
        {
            // need to create scope to make transient services run correctly
            // run this on startup to get records that may not have updated for some reason before restart
            using (var scope = this.services.CreateScope())
            {
                var workCoordinator = scope.ServiceProvider.GetRequiredService<IWorkCoordinator>();
                await workCoordinator.PopulateWorkItemQueueAsync();
                await workCoordinator.PopulatePausedJobInstanceWorkItemsQueueAsync();
            }
        }
        catch (Exception ex)
        {
            this.logger.LogCritical($"Hosted service to instance jobs encountered a failure on startup: {ex.Message}", ex);
        }

        // run this loop until the process is ended per Cancellation Token
        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                //check enterprise feature flag for scheduling jobs
                var enterpriseFeature = true;
                try
                {
                    enterpriseFeature = this.licenseRulesService.IsEnterpriseFeatureAllowed();
                }
                catch(Exception ex)
                {
                    // assume enterprise job execution due to exception with the feature check
                    this.logger.LogError($"Hosted service to schedule jobs encountered a failure with the call to check license: {ex.Message}", ex);
                }

                // When the feature is not allowed, LastRunTime is left unchanged, so the next
                // allowed pass covers the whole gap since the last successful pass.
                if (enterpriseFeature)
                {
                    // determine if jobs should be instanced for active, pending jobs
                    using var scope = services.CreateScope();
                    var workCoordinator = scope.ServiceProvider.GetRequiredService<IWorkCoordinator>();
                    var passStartTime = DateTimeOffset.UtcNow;
                    await workCoordinator.InstanceActivePendingJobs(this.LastRunTime);
                    // Updated only after InstanceActivePendingJobs returns; on an exception the
                    // same window start is reused next pass, so a coordinator that is not
                    // idempotent could instance twice.
                    this.LastRunTime = passStartTime;
                }
            }
            catch (Exception ex)
            {
                this.logger.LogCritical($"Hosted service to instance jobs encountered a failure: {ex.Message}", ex);
            }
            finally
            {
                // The delay does not observe stoppingToken, so shutdown can wait up to one full
                // period.
                await Task.Delay(this.settings.MillisecondPeriod);
            }
        }
    }
}
