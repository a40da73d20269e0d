using System;
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Common.Models;

namespace FoxCentral.Web.Analytics
{
    /// <summary>
    /// Represents a client for tracking analytics events.
    /// </summary>
    public interface IAnalyticsClient
    {
        /// <summary>
        /// Gets the current isolation id for the RPA system.
        /// </summary>
        Guid IsolationId { get; }

        /// <summary>
        /// Gets the assigned region for the RPA system.
        /// </summary>
        string Region { get; }

        /// <summary>
        /// Records that a botflow run started; implementations may ignore it when analytics is
        /// disabled.
        /// </summary>
        void BotflowStartEvent(int jobInstanceId, int botId, int botflowId);

        /// <summary>
        /// Flushes local analytics cache. This will push analytics data to the cloud.
        /// </summary>
        Task<FlushResult> Flush();

        /// <summary>
        /// Gets a Nebula token.
        /// </summary>
        /// <returns></returns>
        Task<string> GetNebulaAccessCode();

        /// <summary>
        /// Requests a new Nebula token.
        /// </summary>
        /// <returns></returns>
        Task<string> RequestNewNebulaAccessCode();

        /// <summary>
        /// Sets the NAS data region to given region
        /// </summary>
        /// <returns></returns>
        Task UpdateRegion(string region);
    }
}
