/*
 * A Quartz job that checks whether the protection certificate in use has been replaced, and if so
 * asks the restart service to restart the service. It only goes ahead when both the product key
 * and the licensing API key are set and a current thumbprint is known. It then fetches the
 * certificates and compares the key-protection thumbprint with the cached current one. Overlapping
 * runs are disallowed. Failures are logged as warnings and not rethrown.
 */
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Services.ProtectionCertificates;
using FoxCentral.Web.Services;
using Microsoft.Extensions.Logging;
using Quartz;

namespace FoxCentral.Web.SystemJobs.Certificates;

[DisallowConcurrentExecution]
public class ManagedCertificateUpdateJob : IJob
{
    private readonly IProtectionCertificateManagementService protectionCertificateManagementService;
    private readonly IRestartService restartService;
    private readonly IProductKeyProvider productKeyProvider;
    private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
    private readonly RpaStartupConfiguration startupConfig;
    private readonly ILogger<ManagedCertificateUpdateJob> logger;

    public ManagedCertificateUpdateJob(
        IProtectionCertificateManagementService protectionCertificateManagementService,
        IRestartService restartService,
        ILoggerFactory loggerFactory,
        IProductKeyProvider productKeyProvider,
        ILicenseAPIKeyProvider licenseApiKeyProvider,
        RpaStartupConfiguration startupConfig
    )
    {
        this.protectionCertificateManagementService = protectionCertificateManagementService;
        this.restartService = restartService;
        this.productKeyProvider = productKeyProvider;
        this.licenseApiKeyProvider = licenseApiKeyProvider;
        this.startupConfig = startupConfig;
        this.logger = loggerFactory.CreateLogger<ManagedCertificateUpdateJob>();
    }

    public async Task Execute(IJobExecutionContext context)
    {
        try
        {
            logger.LogDebug("Triggered ManagedCertificateUpdateJob job");

            // Only run the managed certificate update if a license is installed and a certificate is currently in use.
            if (productKeyProvider.IsSet() &&
                licenseApiKeyProvider.IsSet() &&
                !string.IsNullOrEmpty(protectionCertificateManagementService.CurrentCertificateThumbprint))
            {
                // Fetches the latest certificates. Only the KeyProtectCertificate thumbprint is
                // used below to decide whether anything changed.
                var currentCertificate = await protectionCertificateManagementService.GetProtectionCertificates();

                // Only prompt a restart when the certificate has actually changed (new thumbprint).
                if (currentCertificate.KeyProtectCertificate.Thumbprint is not null &&
                    currentCertificate.KeyProtectCertificate.Thumbprint != protectionCertificateManagementService.CurrentCertificateThumbprint)
                {
                    // This branch is reached only when the fetched thumbprint is non-null and
                    // differs from the current one. A null fetched thumbprint leads to the "no new
                    // certificates" branch instead.
                    logger.LogInformation("New managed certificate found. Attempting to restart the service.");

                    // The restart configuration holds a single restart-service step built from the
                    // startup configuration.
                    await restartService.RestartRpaCentral(new ServiceManagerConfigurationBuilder().AddRestartServiceStep(startupConfig));
                }
                else
                {
                    logger.LogDebug("No new certificates found");
                }
            }
            else
            {
                // This covers three cases: the product key is missing, the licensing API key is
                // missing, or no current thumbprint is recorded.
                logger.LogDebug("License not installed or no certificate installed");
            }
        }
        catch (Exception ex)
        {
            // Failures here are logged at warning level, while the other system jobs log failures
            // as errors. The exception is swallowed either way.
            logger.LogWarning(ex, "Unable to complete job 'ManagedCertificateUpdateJob'");
        }
    }
}
