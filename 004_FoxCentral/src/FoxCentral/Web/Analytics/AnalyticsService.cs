/*
 * Supplies settings to AnalyticsClient. Opt-in and region come from the persisted repository on
 * each call, while environment and the fallback region come from the bound AnalyticsConfiguration.
 */
using System;
using FoxCentral.Infrastructure.Repositories;
using Cytemex.Analytics.Services.Common.Enums;

namespace FoxCentral.Web.Analytics
{

    /// <inheritdoc />
    public class AnalyticsService : IAnalyticsService
    {
        private readonly AnalyticsConfiguration analyticsConfiguration;
        private readonly IAnalyticsConfigurationRepository analyticsConfigurationRepository;

        /// <summary>
        /// Initializes a new instance of the <see cref="AnalyticsService"/> class.
        /// </summary>
        /// <param name="analyticsConfiguration">Autofac configuration injection for analytics.</param>
        /// <param name="analyticsConfigurationRepository">The analytics persistence repository.</param>
        public AnalyticsService(AnalyticsConfiguration analyticsConfiguration, IAnalyticsConfigurationRepository analyticsConfigurationRepository)
        {
            this.analyticsConfiguration = analyticsConfiguration ?? throw new ArgumentNullException(nameof(analyticsConfiguration));
            this.analyticsConfigurationRepository = analyticsConfigurationRepository ?? throw new ArgumentNullException(nameof(analyticsConfigurationRepository));
        }

        /// <inheritdoc />
        public bool GetOptIn() => this.analyticsConfigurationRepository.GetShouldLogAnalytics();

        /// <inheritdoc />
        public string GetRegion()
        {
            var region = this.analyticsConfigurationRepository.GetAnalyticsRegion();

            // A null, empty or whitespace stored region falls back to DefaultRegion: stored "  "
            // returns DefaultRegion, and stored "r1" returns "r1". If DefaultRegion is also blank,
            // AnalyticsClient's constructor throws.
            return string.IsNullOrWhiteSpace(region) ? this.analyticsConfiguration.DefaultRegion : region;
        }

        /// <inheritdoc />
        public EnvironmentType GetEnvironment() => this.analyticsConfiguration.Environment;
    }
}
