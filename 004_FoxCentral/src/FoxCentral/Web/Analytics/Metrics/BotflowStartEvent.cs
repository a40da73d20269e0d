using System;

namespace FoxCentral.Web.Analytics.Metrics
{
    /// <summary>
    /// Represents a botflow start event for analytics.
    /// </summary>
    public class BotflowStartEvent : BaseAnalyticsData
    {
        /// <summary>
        /// Event type name sent to the analytics service; changing it changes how these events are
        /// categorized.
        /// </summary>
        private const string EventTypeBotflowStart = "BotflowStart";

        /// <summary>
        /// Initializes a new instance of the <see cref="BotflowStartEvent"/> class.
        /// </summary>
        public BotflowStartEvent()
            : base(EventTypeBotflowStart)
        {
        }

        /// <summary>
        /// Gets or sets the bot id.
        /// </summary>
        public string BotId { get; set; }

        /// <summary>
        /// Gets or sets the botflow id.
        /// </summary>
        public string BotflowId { get; set; }

        /// <summary>
        /// Gets or sets the instance id for the botflow instance run.
        /// </summary>
        public string InstanceId { get; set; }

        /// <summary>
        /// Gets or sets the date and time the botflow instance was started.
        /// </summary>
        public DateTimeOffset Started { get; set; }
    }
}
