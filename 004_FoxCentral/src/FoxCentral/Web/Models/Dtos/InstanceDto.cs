/*
 * Summary of one instance for list views, serialized with camelCase JSON names. It holds status,
 * error strings, a required start time and an optional completion time, dataset and output flags,
 * and failure and termination counts.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class InstanceDto
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("errors")]
        public IReadOnlyList<string> Errors { get; set; }

        [JsonProperty("dateInitiated")]
        public DateTimeOffset DateInitiated { get; set; }

        /// <summary>
        /// This stays null until a completion time is set, while DateInitiated always carries a
        /// value.
        /// </summary>
        [JsonProperty("dateCompleted")]
        public DateTimeOffset? DateCompleted { get; set; }

        [JsonProperty("hasDataset")]
        public bool HasDataset { get; set; }

        [JsonProperty("hasOutput")]
        public bool HasOutput { get; set; }

        [JsonProperty("failedCount")]
        public int FailedCount { get; set; }

        [JsonProperty("terminatedCount")]
        public int TerminatedCount { get; set; }
    }
}
