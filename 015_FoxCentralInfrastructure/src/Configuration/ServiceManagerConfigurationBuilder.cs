/*
 * Collects service manager steps, the old and new startup configurations and a license key type,
 * then Build copies them into a ServiceRestartConfiguration. Each Add call appends its step and
 * returns the builder for chaining, so steps keep call order and repeats are kept.
 */
using System.Collections.Generic;

namespace FoxCentral.Infrastructure.Configuration
{

    public class ServiceManagerConfigurationBuilder
    {
        private List<ServiceManagerStep> ServiceManagerSteps { get; set; } = new List<ServiceManagerStep>();
        /// <summary>
        /// Starts as an empty instance, so a restart-only build still carries a non-null old
        /// configuration.
        /// </summary>
        private RpaStartupConfiguration OldConfiguration { get; set; } = new RpaStartupConfiguration();
        private RpaStartupConfiguration NewConfiguration { get; set; } = new RpaStartupConfiguration();

        private string LicenseKeyType { get; set; }

        public ServiceManagerConfigurationBuilder AddRestartServiceStep(
            RpaStartupConfiguration startupConfig)
        {
            ServiceManagerSteps.Add(ServiceManagerStep.RestartService);
            // Replaces any new configuration set by an earlier call, so the last call wins.
            NewConfiguration = startupConfig;
            return this;
        }
        public ServiceManagerConfigurationBuilder AddUpdateHttpsCertificateStep(RpaStartupConfiguration currentConfiguration,
            RpaStartupConfiguration newConfiguration, string licenseKeyType)
        {
            ServiceManagerSteps.Add(ServiceManagerStep.UpdateHttpsHosting);
            OldConfiguration = currentConfiguration;
            NewConfiguration = newConfiguration;

            LicenseKeyType = licenseKeyType;
            return this;
        }
        public ServiceRestartConfiguration Build()
        {
            // The step list is passed by reference, so later Add calls on this builder also change
            // the built result's list.
            return new ServiceRestartConfiguration
            {
                LicenseKeyType = LicenseKeyType,
                NewConfiguration = NewConfiguration,
                OldConfiguration = OldConfiguration,
                ServiceManagerSteps = ServiceManagerSteps
            };
        }
    }
}
