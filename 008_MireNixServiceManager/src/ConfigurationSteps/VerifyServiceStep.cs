using System;
using System.Net.Http;
using FoxCentral.Infrastructure.Configuration;
using MireNix.ServiceManager.Configuration;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps;

/// <summary>
/// Class for verifying that the configured service responds with a valid certificate.
/// </summary>
public class VerifyServiceStep : IConfigurationStep
{
    private readonly IServiceRestartConfiguration restartConfig;
    private readonly IVerifyServiceClientFactory verifyClientFactory;
    private readonly ILogger<VerifyServiceStep> logger;

    /// <summary>
    /// Kept per instance; the client that is used comes from the factory.
    /// </summary>
    private readonly HttpClientHandler handler = new HttpClientHandler();

    /// <summary>
    /// Create a new instance of <see cref="VerifyServiceStep" />.
    /// </summary>
    /// <param name="restartConfig">The current restart configuration.</param>
    /// <param name="verifyServiceClientFactory">Client factory for creating new client instances.</param>
    /// <param name="loggerFactory">Logger factory configured via dependency injection configuration.</param>
    public VerifyServiceStep(IServiceRestartConfiguration restartConfig, IVerifyServiceClientFactory verifyServiceClientFactory, ILoggerFactory loggerFactory)
    {
        this.restartConfig = restartConfig ?? throw new ArgumentNullException(nameof(restartConfig));
        this.verifyClientFactory = verifyServiceClientFactory ?? throw new ArgumentNullException(nameof(verifyServiceClientFactory));
        loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        this.logger = loggerFactory.CreateLogger<VerifyServiceStep>();
        // Vital, so an unreachable service or a rejected certificate rolls back the whole change.
        this.Vital = true;
    }

    /// <inheritdoc />
    public bool Vital { get; }

    /// <summary>
    /// Rolls back the step to the old state.
    /// </summary>
    public void Down()
    {
        this.logger.LogInformation("Failed to configure RPA Central certificate. Please check for other error logs.");
    }

    /// <summary>
    ///     Performs the actions to establish the step.
    /// </summary>
    public void Up()
    {
        // The host name must match the certificate subject, or the client factory's certificate
        // check fails.
        string uri = $"https://{this.restartConfig.NewConfiguration.ServiceUrl}:{this.restartConfig.NewConfiguration.ServicePort}/api/ping";
        this.logger.LogInformation("Verifying the service configured at " + uri + ".");

        using (var client = this.verifyClientFactory.CreateHttpClient())
        {
            // Only a thrown exception fails the step; any HTTP status code, even an error code,
            // counts as a pass.
            using var res = client.GetAsync(new Uri(uri)).GetAwaiter().GetResult();

            this.logger.LogInformation(uri + " reported with valid certificate.");
        }
    }
}
