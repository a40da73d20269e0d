using System;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Services;
using MireNix.ServiceManager.Helpers;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Class for unbinding the certificate currently bound to a target port.
    /// </summary>
    public class UnbindOldCertificateStep : IConfigurationStep
    {
        private readonly IServiceRestartConfiguration restartConfig;
        private readonly IXmlFileHelper xmlFileHelper;
        private readonly IHttpsCertificateService certificateService;
        private readonly ILogger<UnbindOldCertificateStep> logger;

        /// <summary>
        /// Create a new instance of <see cref="UnbindOldCertificateStep" />.
        /// </summary>
        /// <param name="certificateService">Custom object for managing https certificates.</param>
        /// <param name="restartConfig">The current restart configuration.</param>
        /// <param name="xmlFileHelper">Custom xml file manipulation wrapper object.</param>
        /// <param name="loggerFactory">Logger factory configured via dependency injection configuration.</param>
        public UnbindOldCertificateStep(
            IHttpsCertificateService certificateService,
            IServiceRestartConfiguration restartConfig,
            IXmlFileHelper xmlFileHelper,
            ILoggerFactory loggerFactory)
        {
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));

            this.certificateService = certificateService ?? throw new ArgumentNullException(nameof(certificateService));
            this.restartConfig = restartConfig ?? throw new ArgumentNullException(nameof(restartConfig));
            this.xmlFileHelper = xmlFileHelper ?? throw new ArgumentNullException(nameof(xmlFileHelper));

            this.Vital = true;
            this.logger = loggerFactory.CreateLogger<UnbindOldCertificateStep>();
        }

        /// <inheritdoc />
        public bool Vital { get; } = true;

        /// <summary>
        /// Rolls back the step to the old state.
        /// </summary>
        public void Down()
        {
            // With no old thumbprint and a localhost URL, a new trial certificate is generated so
            // the old endpoint still gets a binding.
            if (string.IsNullOrEmpty(this.restartConfig.OldConfiguration.HttpsCertificateThumbprint)
                && this.restartConfig.OldConfiguration.ServiceUrl == "localhost")
            {
                this.logger.LogDebug("Generating new trial self-signed certificate and setting it in config");
                string generatedCertThumbprint = this.certificateService.GenerateTrialHttpsCert();
                // The generated thumbprint is written back into the old configuration, so later
                // rollbacks see it as well.
                this.restartConfig.OldConfiguration.HttpsCertificateThumbprint = generatedCertThumbprint;
            }
            else if (string.IsNullOrEmpty(this.restartConfig.OldConfiguration.HttpsCertificateThumbprint))
            {
                // For a non-localhost URL without a thumbprint there is nothing to rebind, so
                // rollback stops here.
                throw new Exception("Could not roll back port bindings to bind old certificate to target port.");
            }

            string endpoint = $"{this.restartConfig.OldConfiguration.ServiceIpAddress}:{this.restartConfig.OldConfiguration.ServicePort}";
            this.logger.LogDebug("Rollback: Re-Binding old configured cert to uri: " + endpoint);

            this.certificateService.BindCertificateToPort(endpoint, this.restartConfig.OldConfiguration.HttpsCertificateThumbprint);
        }

        /// <summary>
        /// Performs the actions to establish the step.
        /// </summary>
        public void Up()
        {
            string endpoint = $"{this.restartConfig.OldConfiguration.ServiceIpAddress}:{this.restartConfig.OldConfiguration.ServicePort}";
            this.logger.LogInformation("Unbinding the certificates from URI: " + endpoint);

            // Unbinds the old endpoint before the new certificate is bound, which matters when old
            // and new share an ip:port.
            this.certificateService.UnbindCertificateFromPort(endpoint);
        }
    }
}
