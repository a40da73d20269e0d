/*
 * No-op IAnalyticsClient returning what AnalyticsClient gives when opted out: Guid.Empty, null
 * results and completed tasks, without touching the library or storage.
 */
using System;
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Common.Models;

namespace FoxCentral.Web.Analytics
{
    /// <inheritdoc />
    public class NullAnalyticsClient : IAnalyticsClient
    {
        /// <inheritdoc />
        public Guid IsolationId => Guid.Empty;

        /// <inheritdoc />
        public string Region => null;

        public void BotflowStartEvent(int jobInstanceId, int botId, int botflowId) { }

        /// <inheritdoc />
        public Task<FlushResult> Flush()
        {
            // Already-completed tasks, so awaiting callers continue immediately.
            return Task.FromResult<FlushResult>(null);
        }

        /// <inheritdoc />
        public Task<string> GetNebulaAccessCode()
        {
            return Task.FromResult<string>(null);
        }

        /// <inheritdoc />
        public Task<string> RequestNewNebulaAccessCode()
        {
            return Task.FromResult<string>(null);
        }

        /// <inheritdoc />
        public Task UpdateRegion(string region)
        {
            // The region argument is ignored, including null.
            return Task.CompletedTask;
        }
    }
}
