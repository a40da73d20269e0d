/*
 * Builds the validated JSON record for one analytics event. The constructor copies identity, time,
 * type, schema, product and entity fields from an AnalyticsEventData and serializes the event
 * itself into Payload. The constructor sets neither ContractVersion nor IsolationId, so a caller
 * must assign them before ToJson. ToJson checks every attribute-marked property, then writes
 * compact JSON in a fixed field order or throws InvalidEventDataException.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Cytemex.Analytics.Services.Common.Attributes;
using Cytemex.Analytics.Services.Common.Exceptions;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class TalonData
    {
        /// <summary>
        /// Gives compact single-line output with ISO 8601 dates. As a private field, it is not
        /// itself serialized by Json.NET.
        /// </summary>
        private readonly JsonSerializerSettings jsonSerializerSettings = new JsonSerializerSettings
        {
            Formatting = Formatting.None,
            DateFormatHandling = DateFormatHandling.IsoDateFormat,
        };

        public TalonData(AnalyticsEventData eventData)
        {
            if (eventData == null)
            {
                throw new ArgumentNullException("Event data not populated");
            }

            CorrelationId = eventData.CorrelationId;
            EventDateTime = eventData.EventDateTime;
            EventType = eventData.EventType;
            PayloadSchemaFile = eventData.PayloadSchemaFile;
            ProductId = eventData.ProductId;
            ProductVersion = eventData.ProductVersion;
            EntityId = eventData.EntityId;
            // Serializes the event and parses it back so Payload is a JObject. The base event
            // members are JsonIgnore, so Payload holds only what a derived event type adds.
            Payload = JObject.Parse(JsonConvert.SerializeObject(eventData, jsonSerializerSettings));
            PayloadVersion = eventData.PayloadVersion;
        }

        /// <summary>
        /// Order fixes the written sequence, from correlationId first to payload last.
        /// </summary>
        [JsonProperty("correlationId", Order = 0)]
        [NotEmptyGuid]
        public Guid CorrelationId { get; set; }

        /// <summary>
        /// Carries no constraint and is written as null when unset.
        /// </summary>
        [JsonProperty("customerId", Order = 1)]
        public string CustomerId { get; set; }

        [JsonProperty("eventDateTime", Order = 2)]
        public DateTimeOffset EventDateTime { get; set; }

        [JsonProperty("eventType", Order = 3)]
        [Required(AllowEmptyStrings = false)]
        public string EventType { get; set; }

        /// <summary>
        /// Not set by the constructor, so validation fails until a caller assigns a non-blank
        /// value.
        /// </summary>
        [JsonProperty("contractVersion", Order = 4)]
        [Required(AllowEmptyStrings = false)]
        public string ContractVersion { get; set; }

        [JsonProperty("productId", Order = 5)]
        [Required(AllowEmptyStrings = false)]
        public string ProductId { get; set; }

        [JsonProperty("productVersion", Order = 6)]
        public string ProductVersion { get; set; }

        /// <summary>
        /// Defaults to Guid.Empty, which NotEmptyGuid rejects, so validation fails until an
        /// isolation id is assigned.
        /// </summary>
        [JsonProperty("isolationId", Order = 7)]
        [NotEmptyGuid]
        public Guid IsolationId { get; set; }

        [JsonProperty("entityId", Order = 8)]
        public string EntityId { get; set; }

        [JsonProperty("payloadSchemaFile", Order = 9)]
        public string PayloadSchemaFile { get; set; }

        [JsonProperty("payloadVersion", Order = 10)]
        public string PayloadVersion { get; set; }

        [JsonProperty("payload", Order = 11)]
        public JObject Payload { get; }

        /// <summary>
        /// The thrown message joins every failure with a space. For example, a null ContractVersion
        /// contributes "The ContractVersion field is required."
        /// </summary>
        public string ToJson()
        {
            if (IsValid(out List<ValidationResult> validationResults))
            {
                return JsonConvert.SerializeObject(this, jsonSerializerSettings);
            }

            throw new InvalidEventDataException(string.Join(" ", validationResults));
        }

        /// <summary>
        /// validateAllProperties makes the validator run every attribute, not only Required, so
        /// NotEmptyGuid is checked too. Results collects each failure, and the return is true only
        /// when none occurred.
        /// </summary>
        public bool IsValid(out List<ValidationResult> results)
        {
            var context = new ValidationContext(this);
            results = new List<ValidationResult>();
            return Validator.TryValidateObject(this, context, results, validateAllProperties: true);
        }
    }
}
