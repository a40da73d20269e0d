/*
 * Repeatedly hands work to idle bots. Every ten seconds it opens a DI scope and walks the ids of
 * the currently connected bots. For each bot that IWorkCoordinator reports as a valid target, it
 * asks the coordinator to assign the bot to a job instance. Errors are logged, and the loop keeps
 * going until shutdown.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Coordinators;
using FoxCentral.Web.Services;
using FoxCentral.Web.SignalR;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using System;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

namespace FoxCentral.Web.BackgroundServices
{
    public class JobDispatcherService : BackgroundService
    {
        private readonly IServiceProvider services;
        private readonly ILogger<JobDispatcherService> logger;

        public JobDispatcherService(
            IServiceProvider services,
            ILoggerFactory loggerFactory
            )
        {
            this.services = services;
            logger = loggerFactory.CreateLogger<JobDispatcherService>();
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            // The token is checked only between passes. A pass that has started runs to completion
            // unless an awaited call throws.
            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    using var serviceScope = services.CreateScope();

                    var workCoordinator = serviceScope.ServiceProvider.GetService<IWorkCoordinator>();
                    var botConnectionLookupSvc = serviceScope.ServiceProvider.GetService<IBotConnectionLookupService>();

                    // Bots are checked and assigned one at a time, so each assignment completes
                    // before the next bot's eligibility is evaluated.
                    foreach (var botId in botConnectionLookupSvc.GetConnectedBotIds())
                    {
                        var isValidTarget = await workCoordinator.IsBotValidTargetForAssignment(botId);

                        if(isValidTarget){
                            await workCoordinator.AssignBotToJobInstance(botId);
                        }
                    }
                }
                catch (Exception ex)
                {
                    logger.LogError($"Job dispatcher service encountered an error: {ex.Message}, {ex.StackTrace}");
                }
                finally
                {
                    // A fixed 10000 ms pause runs after both successful and failed passes.
                    // Cancellation during the pause throws and ends the service.
                    await Task.Delay(10000, stoppingToken);
                }
            }
        }

    }
}
