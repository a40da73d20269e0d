/*
 * Quartz job that pushes cached analytics data by calling IAnalyticsClient.Flush; AnalyticsModule
 * schedules it with the FlushCronSchedule cron expression.
 */
using System;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Quartz;

namespace FoxCentral.Web.Analytics
{
    /// <inheritdoc />
    public class FlushAnalyticsJob : IJob
    {
        private readonly IAnalyticsClient analyticsClient;
        private readonly ILogger<FlushAnalyticsJob> logger;

        public FlushAnalyticsJob(IAnalyticsClient analyticsClient, ILoggerFactory loggerFactory)
        {
            this.analyticsClient = analyticsClient ?? throw new ArgumentNullException(nameof(analyticsClient));
            _ = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));

            this.logger = loggerFactory.CreateLogger<FlushAnalyticsJob>();
        }

        /// <inheritdoc />
        public async Task Execute(IJobExecutionContext context)
        {
            this.logger.LogDebug("Flushing Analytics data.");
            // The FlushResult is ignored; when opted out or uninitialized, Flush returns null and
            // nothing is sent.
            await this.analyticsClient.Flush();
        }
    }
}
