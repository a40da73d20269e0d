using System;
using System.Net;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Services;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Class for binding the new certificate to a port range.
    /// </summary>
    public class BindNewCertificateStep : IConfigurationStep
    {
        private readonly IServiceRestartConfiguration restartConfig;
        private readonly IHttpsCertificateService certificateService;
        private readonly ILogger<BindNewCertificateStep> logger;

        /// <summary>
        /// Create a new instance of <see cref="BindNewCertificateStep" />.
        /// </summary>
        /// <param name="certificateService">Custom object for managing https certificates.</param>
        /// <param name="restartConfig">The current restart configuration.</param>
        /// <param name="loggerFactory">Logger factory configured via dependency injection configuration.</param>
        public BindNewCertificateStep(IHttpsCertificateService certificateService, IServiceRestartConfiguration restartConfig, ILoggerFactory loggerFactory)
        {
            this.certificateService = certificateService ?? throw new ArgumentNullException(nameof(certificateService));
            this.restartConfig = restartConfig ?? throw new ArgumentNullException(nameof(restartConfig));
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));

            // The step is vital, so a failure here rolls back the steps already run.
            this.Vital = true;
            this.logger = loggerFactory.CreateLogger<BindNewCertificateStep>();
        }

        /// <inheritdoc />
        public bool Vital { get; } = true;

        /// <summary>
        /// Rolls back the step to the old state.
        /// </summary>
        public void Down()
        {
            // Rollback unbinds the new endpoint only; rebinding the old certificate falls to the
            // unbind-old step's rollback.
            string endpoint = $"{this.restartConfig.NewConfiguration.ServiceIpAddress}:{this.restartConfig.NewConfiguration.ServicePort}";
            this.logger.LogDebug("Rolling back step BindNewCertificateStep: Unbinding the certificates from URI: " + endpoint);

            this.certificateService.UnbindCertificateFromPort(endpoint);
        }

        /// <summary>
        /// Performs the actions to establish the step.
        /// </summary>
        public void Up()
        {
            string endpoint = $"{this.restartConfig.NewConfiguration.ServiceIpAddress}:{this.restartConfig.NewConfiguration.ServicePort}";
            this.logger.LogDebug("Binding newly configured cert to uri: " + endpoint);

            // unbind whatever certificate is currently associated with the url in HTTP.SYS
            this.certificateService.UnbindCertificateFromPort(endpoint);

            // bind new certificate to port
            this.certificateService.BindCertificateToPort(endpoint, this.restartConfig.NewConfiguration.HttpsCertificateThumbprint);

            // allow http.sys to listen on the port for IPv4/IPv6 any address to avoid access denied errors
            this.certificateService.AllowListenerOnAddress(IPAddress.Any.ToString());
            // Both wildcard addresses are granted so the service can listen whether it binds over
            // IPv4 or IPv6.
            this.certificateService.AllowListenerOnAddress(IPAddress.IPv6Any.ToString());
        }
    }
}
