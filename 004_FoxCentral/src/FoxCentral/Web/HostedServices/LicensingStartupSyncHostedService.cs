/*
 * Runs a full bots-and-botflows Licensing sync during host startup and makes the host wait for it.
 * StartAsync resolves the API key provider and the sync service from a fresh DI scope and refuses
 * to run without an API key, then awaits the sync. Any exception, including the missing-key one,
 * propagates out of StartAsync and stops the host from starting.
 */
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web.Services.Licensing;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;
using System.Runtime.Versioning;

namespace FoxCentral.Web.HostedServices;

/// <summary>
/// Ensures Bots and Botflows sync to Licensing completes before the application finishes startup.
/// </summary>
public class LicensingStartupSyncHostedService : IHostedService
{
    private readonly IServiceScopeFactory scopeFactory;
    private readonly ILogger<LicensingStartupSyncHostedService> logger;

    public LicensingStartupSyncHostedService(
        IServiceScopeFactory scopeFactory,
        ILogger<LicensingStartupSyncHostedService> logger)
    {
        this.scopeFactory = scopeFactory;
        this.logger = logger;
    }

    [SupportedOSPlatform("windows")]
    public async Task StartAsync(CancellationToken cancellationToken)
    {
        // A scope is created because a hosted service lives for the whole app and should not hold
        // scoped services directly; the scope and everything resolved from it are disposed when
        // StartAsync returns.
        using var scope = scopeFactory.CreateScope();
        var apiKeyProvider = scope.ServiceProvider.GetRequiredService<ILicenseAPIKeyProvider>();
        var syncService = scope.ServiceProvider.GetRequiredService<LicensingSyncService>();

        var apiKey = apiKeyProvider.GetAPIKey();
        if (string.IsNullOrWhiteSpace(apiKey))
        {
            throw new InvalidOperationException("Licensing API key is not set; cannot run startup sync.");
        }

        logger.LogInformation("Starting blocking Licensing sync (bots + botflows). Startup will wait.");
        await syncService.SyncAllAsync(apiKey, cancellationToken).ConfigureAwait(false);
        logger.LogInformation("Blocking Licensing sync completed successfully.");
    }

    public Task StopAsync(CancellationToken cancellationToken) => Task.CompletedTask;
}
