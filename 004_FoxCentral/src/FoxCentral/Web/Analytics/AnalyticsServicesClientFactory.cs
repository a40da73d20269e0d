/*
 * Produces a new AnalyticsServicesClient for every GetClient call, handing it a delegate that asks
 * the static WelbeVoServices for its client.
 */
using System;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client;
using Cytemex.Analytics.Services.Common.Contracts;

namespace FoxCentral.Web.Analytics
{
    /// <inheritdoc />
    public class AnalyticsServicesClientFactory : IAnalyticsServicesClientFactory
    {
        private readonly ILoggerFactory loggerFactory;

        /// <summary>
        /// Initializes a new instance of the <see cref="AnalyticsServicesClientFactory"/> class.
        /// </summary>
        /// <param name="loggerFactory">Used to create loggers.</param>
        public AnalyticsServicesClientFactory(ILoggerFactory loggerFactory)
        {
            this.loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        }

        /// <inheritdoc />
        public IAnalyticsServicesClient GetClient()
        {
            // A local function rather than the client itself, so the lookup is deferred until each
            // RecordEvent or Flush on the wrapper.
            IWelbeVoServicesClient NasClientFunc() => WelbeVoServices.GetClient();

            return new AnalyticsServicesClient(NasClientFunc, this.loggerFactory);
        }
    }
}
