/*
 * Retries failed callbacks for job instances on a fixed period. Each pass opens a DI scope and
 * asks the retry coordinator for the failed job-instance DTOs. It retries them one after another,
 * passing false as the second argument. An exception ends the pass and logs only its message, and
 * the items left over wait for the next pass.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Coordinators;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;

namespace FoxCentral.Web.BackgroundServices;

public class NwcCallbackRetryService : BackgroundService
{
    private readonly IServiceProvider services;
    private readonly NwcCallbackRetrySettings settings;
    private readonly ILogger<NwcCallbackRetryService> logger;

    public NwcCallbackRetryService(
        IServiceProvider services,
        NwcCallbackRetrySettings settings,
        ILoggerFactory loggerFactory)
    {
        this.services = services ?? throw new ArgumentNullException(nameof(services));
        this.settings = settings ?? throw new ArgumentNullException(nameof(settings));
        this.logger = loggerFactory.CreateLogger<NwcCallbackRetryService>();
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // run this loop until the process is ended per Cancellation Token
        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                using (var serviceScope = this.services.CreateScope())
                {
                    var retryCoordinator = serviceScope.ServiceProvider.GetService<INwcRetryCoordinator>();
                    var retryItems = await retryCoordinator.GetFailedJobInstanceDtosToRetry();
                    foreach (var retryItem in retryItems)
                    {
                        // Items are awaited one at a time, so a throw on one item skips every item
                        // after it in this pass.
                        await retryCoordinator.RetryFailedJobInstanceDto(retryItem, false);
                    }
                }
            }catch(Exception ex)
            {
                this.logger.LogError($"Error in NWC callback service: {ex.Message}");
            }
            finally
            {
                // Passing stoppingToken lets shutdown cancel the wait. The cancellation exception
                // thrown from finally leaves the loop.
                await Task.Delay(this.settings.MillisecondPeriod, stoppingToken);
            }
        }
    }
}
