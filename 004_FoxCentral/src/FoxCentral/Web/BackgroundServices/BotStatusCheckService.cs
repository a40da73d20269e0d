/*
 * Periodically asks connected bots for a status update. Each pass opens its own DI scope and reads
 * the connected bot ids from IBotConnectionLookupService. IBotStatusService filters those ids
 * against the time of the previous pass, and a request stamped with the current pass time goes to
 * each selected bot. LastCheckTime carries the window boundary from one pass to the next, even
 * when a pass fails.
 */
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Services;
using FoxCentral.Web.SignalR;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace FoxCentral.Web.BackgroundServices
{
    public class BotStatusCheckService : BackgroundService
    {
        private readonly BotStatusCheckSettings botStatusCheckSettings;
        private readonly IServiceProvider services;
        private readonly ILogger<BotStatusCheckService> logger;

        public BotStatusCheckService(
            BotStatusCheckSettings botStatusCheckSettings,
            IServiceProvider services,
            ILoggerFactory loggerFactory
            )
        {
            // Starts the first window at construction time, so the first pass covers the span
            // since the service was built.
            LastCheckTime = DateTimeOffset.Now;
            _ = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            this.botStatusCheckSettings = botStatusCheckSettings ?? throw new ArgumentNullException(nameof(botStatusCheckSettings));
            this.services = services ?? throw new ArgumentNullException(nameof(services));
            this.logger = loggerFactory.CreateLogger<BotStatusCheckService>();
        }

        private DateTimeOffset LastCheckTime { get; set; }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            // Waits one full period before the first pass. If shutdown cancels the token during
            // this wait, the delay throws and ExecuteAsync ends.
            await Task.Delay(botStatusCheckSettings.MillisecondPeriod, stoppingToken);
            while (!stoppingToken.IsCancellationRequested)
            {
                // Taken before any work, so the same instant is used as the request time and as
                // the next window's start. This way no gap opens between windows.
                var newCheckTime = DateTimeOffset.Now;
                try
                {
                    // A new scope each pass lets a long-lived hosted service use scoped services
                    // and dispose them afterwards.
                    using var serviceScope = services.CreateScope();
                    var botStatusService = serviceScope.ServiceProvider.GetService<IBotStatusService>();
                    var connectionService = serviceScope.ServiceProvider.GetService<IBotConnectionLookupService>();

                    var connectedBotIds = connectionService.GetConnectedBotIds().ToHashSet();

                    var botsToCheck = await botStatusService.FilterBotsForStatusCheckAsync(connectedBotIds, LastCheckTime);

                    var updateRequest = new FoxCentral.Integration.Models.StatusUpdateRequest { RequestTime = newCheckTime };

                    foreach (var bot in botsToCheck)
                    {
                        await connectionService.SendStatusUpdateRequest(bot.UserName, bot.MachineName, updateRequest);
                    }
                    
                }
                catch (Exception ex)
                {
                    logger.LogError($"Bot status check service encountered an error: {ex.Message}, {ex.StackTrace}");
                }
                finally
                {
                    // Advances the window even after an exception, so a failed span is not
                    // retried. For example, with a period of 30000 ms, passes start about every 30
                    // s plus the time the work takes.
                    LastCheckTime = newCheckTime;
                    await Task.Delay(botStatusCheckSettings.MillisecondPeriod, stoppingToken);
                }

            }
        }
    }
}
