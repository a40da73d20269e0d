/*
 * Queues dataset instances on a loop. Each pass creates a DI scope, resolves the work coordinator
 * and awaits QueueDatasetInstancesAsync. A failure is logged as critical and does not stop the
 * loop.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using FoxCentral.Web.Coordinators;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;

namespace FoxCentral.Web.BackgroundServices;

public class QueueDatasetInstancesService : BackgroundService
{
    private readonly IServiceProvider services;
    private readonly ILogger<QueueDatasetInstancesService> logger;

    public QueueDatasetInstancesService(
        IServiceProvider services,
        ILoggerFactory loggerFactory)
    {
        this.services = services ?? throw new ArgumentNullException(nameof(services));
        loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        this.logger = loggerFactory.CreateLogger<QueueDatasetInstancesService>();
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // run this loop until the process is ended per Cancellation Token
        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                // A new scope per pass means the coordinator and its dependencies are created
                // fresh and disposed at the end of each pass.
                using (var serviceScope = this.services.CreateScope())
                {
                    var workCoordinator = serviceScope.ServiceProvider.GetRequiredService<IWorkCoordinator>();
                    await workCoordinator.QueueDatasetInstancesAsync();
                }
            }
            catch (Exception ex)
            {
                this.logger.LogCritical($"Hosted service to queue dataset instances encountered a failure: {ex.Message}", ex);
            }
            finally
            {
                // The period is fixed at 5000 ms rather than read from settings. No token is
                // passed, so a stop request waits for the delay to end.
                await Task.Delay(5000);
            }
        }
    }
}
