using System.Security.Cryptography.X509Certificates;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Services;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Class used for removing the old trial certificate from the store.
    /// </summary>
    public class RemoveTrialCertificateStep : IConfigurationStep
    {
        private readonly ILogger<RemoveTrialCertificateStep> logger;

        private readonly IHttpsCertificateService certificateService;
        private readonly IServiceRestartConfiguration restartConfig;

        /// <inheritdoc />
        public bool Vital { get; }

        /// <summary>
        /// Initializes a new instance of <see cref="RemoveTrialCertificateStep" />.
        /// </summary>
        /// <param name="loggerFactory"><see cref="ILoggerFactory"/> object.</param>
        /// <param name="certificateService"><see cref="IHttpsCertificateService"/> wrapper object for manipulating certificates.</param>
        /// <param name="restartConfig">Configuration holder for operation of host update.</param>
        public RemoveTrialCertificateStep(
            ILoggerFactory loggerFactory,
            IHttpsCertificateService certificateService,
            IServiceRestartConfiguration restartConfig)
        {
            // Not vital, so a failure to remove the certificate does not trigger a rollback.
            this.Vital = false;
            this.logger = loggerFactory.CreateLogger<RemoveTrialCertificateStep>();
            this.certificateService = certificateService;
            this.restartConfig = restartConfig;
        }

        /// <summary>
        /// Perform step revert.
        /// </summary>
        public void Down()
        {
        }

        /// <summary>
        /// Perform step activation.
        /// </summary>
        public void Up()
        {
            // The old thumbprint is removed because, after a rebind, the old certificate is no
            // longer in use.
            if (this.LicenseKeyIsTrial(this.restartConfig.LicenseKeyType))
            {
                this.logger.LogDebug("Managing trial state updates for trial state: " + this.LicenseKeyIsTrial(this.restartConfig.LicenseKeyType).ToString());

                // Removed from both the Root and the personal store, since the self-signed
                // certificate sits in each.
                this.certificateService.RemoveCertFromLocalMachineStore(this.restartConfig.OldConfiguration.HttpsCertificateThumbprint, StoreName.Root);
                this.certificateService.RemoveCertFromLocalMachineStore(this.restartConfig.OldConfiguration.HttpsCertificateThumbprint, StoreName.My);

                this.logger.LogDebug("Removed self-signed certificate from stores.");
            }
        }

        private bool LicenseKeyIsTrial(string licenseKeyType)
        {
            return false;
        }
    }
}
