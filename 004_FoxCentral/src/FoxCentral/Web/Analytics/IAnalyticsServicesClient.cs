using System;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Models;

namespace FoxCentral.Web.Analytics
{
    /// <summary>
    /// Represents a client used to communicate with Cytemex Analytics Services.
    /// </summary>
    public interface IAnalyticsServicesClient
    {
        /// <summary>
        /// Gets the isolation id.
        /// </summary>
        Guid IsolationId { get; }

        /// <summary>
        /// Gets the analytics cloud region.
        /// </summary>
        string Region { get; }

        /// <summary>
        /// Tests connectivity to the configured API servers.
        /// </summary>
        /// <returns>The results of the connectivity tests.</returns>
        Task<CheckConnectivityResults> CheckConnectivity();

        /// <summary>
        /// Gets a Nebula access code.
        /// </summary>
        /// <returns>The nebula access token.</returns>
        Task<NebulaAccessToken> GetNebulaAccessCode();

        /// <summary>
        /// Initializes Cytemex Analytics Service and registers the product with Cytemex Analytics.
        /// </summary>
        /// <param name="productInformation">Information about the product being initialized.</param>
        /// <param name="storageProvider">The storage provider.</param>
        /// <param name="configuration">The Cytemex Analytics Services configuration.</param>
        /// <param name="loggerFactory">The ILoggerFactory for log messages.</param>
        /// <returns>The <see cref="TalonInfo"/> from the initialization</returns>
        TalonInfo Initialize(
            ProductInformation productInformation, 
            IStorageProvider storageProvider, 
            WelbeVoServicesConfiguration configuration,
            ILoggerFactory loggerFactory = null);

        /// <summary>
        /// Records the specified event data via Cytemex Analytics.
        /// </summary>
        /// <param name="eventData">The event data to record.</param>
        /// <returns>The talon associated with the recorded event data.</returns>
        TalonData RecordEvent(AnalyticsEventData eventData);

        /// <summary>
        /// Requests a new Nebula access token.
        /// </summary>
        /// <returns>The new access token.</returns>
        Task<NebulaAccessToken> RequestNewNebulaAccessCode();

        /// <summary>
        /// Flushes the Analytic services client cache. 
        /// </summary>
        Task<FlushResult> Flush();

    }
}
