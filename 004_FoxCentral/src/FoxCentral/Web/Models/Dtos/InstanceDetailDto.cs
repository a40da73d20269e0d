/*
 * Detail view of one instance for JSON output. It has the same fields as InstanceDto, which are
 * status, errors, timestamps, dataset and output flags, and failure and termination counts. It
 * adds a publish date, the assigned bots and a separate work-item bot as domain RpaBotDto values,
 * a dataset access flag, and the originator.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Models.Dtos
{
    public class InstanceDetailDto
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("errors")]
        public IReadOnlyList<string> Errors { get; set; }

        /// <summary>
        /// This is not nullable, unlike DateCompleted and DatePublished, so it always serializes a
        /// value, which is the default DateTimeOffset if it was never set.
        /// </summary>
        [JsonProperty("dateInitiated")]
        public DateTimeOffset DateInitiated { get; set; }

        [JsonProperty("dateCompleted")]
        public DateTimeOffset? DateCompleted { get; set; }

        [JsonProperty("datePublished")]
        public DateTimeOffset? DatePublished { get; set; }

        [JsonProperty("assignedBots")]
        public IReadOnlyList<RpaBotDto> AssignedBots { get; set; }

        [JsonProperty("hasDataset")]
        public bool HasDataset { get; set; }

        /// <summary>
        /// A single bot kept apart from the AssignedBots list.
        /// </summary>
        [JsonProperty("workItemBot")]
        public RpaBotDto WorkItemBot { get; set; }

        [JsonProperty("hasOutput")]
        public bool HasOutput { get; set; }

        [JsonProperty("failedCount")]
        public int FailedCount { get; set; }

        [JsonProperty("terminatedCount")]
        public int TerminatedCount { get; set; }

        [JsonProperty("accessingDataset")]
        public bool AccessingDataset { get; set; }

        /// <summary>Display name of the user who ran the instance.</summary>
        [JsonProperty("originator")]
        public string Originator { get; set; }
    }
}
