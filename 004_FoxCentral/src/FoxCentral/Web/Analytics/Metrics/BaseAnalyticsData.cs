using Cytemex.Analytics.Services.Common.Models;

namespace FoxCentral.Web.Analytics.Metrics
{
    /// <summary>
    /// The base analytics object in which analytics objects should inherit from.
    /// </summary>
    public abstract class BaseAnalyticsData : AnalyticsEventData
    {
        /// <inheritdoc />
        protected BaseAnalyticsData(string eventType, string payloadSchemaFile = "")
            : base(eventType, payloadSchemaFile)
        {
        }

        /// <inheritdoc />
        public override string ProductId { get; set; } = "RPA";

        /// <inheritdoc />
        public override string ProductVersion { get; set; } = "1.3.0";
    }
}
