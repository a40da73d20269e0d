/*
 * Abstract base for analytics events. The constructor stamps each instance with a fresh
 * CorrelationId and the local time with its offset, so the time is fixed at construction. Every
 * member is marked JsonIgnore, so serializing an event emits only what a derived type adds.
 * TalonData copies these members into its own fields and serializes the event as its payload.
 */
using System;
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.Models
{
    public abstract class AnalyticsEventData
    {
        protected AnalyticsEventData(string eventType, string payloadSchemaFile = "")
        {
            EventType = eventType;
            PayloadSchemaFile = payloadSchemaFile;
            CorrelationId = Guid.NewGuid();
            EventDateTime = DateTimeOffset.Now;
        }

        [JsonIgnore]
        public Guid CorrelationId { get; }

        [JsonIgnore]
        public DateTimeOffset EventDateTime { get; }

        [JsonIgnore]
        public string EventType { get; }

        [JsonIgnore]
        public string PayloadSchemaFile { get; }

        /// <summary>
        /// Defaults to "1.0" unless a caller sets it.
        /// </summary>
        [JsonIgnore]
        public string PayloadVersion { get; set; } = "1.0";

        [JsonIgnore]
        public string EntityId { get; set; }

        /// <summary>
        /// Derived types must supply both product members; TalonData copies them into productId and
        /// productVersion.
        /// </summary>
        [JsonIgnore]
        public abstract string ProductVersion { get; set; }

        [JsonIgnore]
        public abstract string ProductId { get; set; }
    }
}
