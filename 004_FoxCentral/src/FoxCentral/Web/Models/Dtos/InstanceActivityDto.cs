/*
 * One activity row of an instance, with its record number, status, message, start and end times,
 * and the bot's id, name and status, all under camelCase JSON names.
 */
using System;
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class InstanceActivityDto
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        /// <summary>
        /// This is nullable, as are both dates and BotId, so each can serialize as null when unset.
        /// </summary>
        [JsonProperty("recordNumber")]
        public int? RecordNumber { get; set; }

        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }

        [JsonProperty("dateInitiated")]
        public DateTimeOffset? DateInitiated { get; set; }

        [JsonProperty("dateCompleted")]
        public DateTimeOffset? DateCompleted { get; set; }

        [JsonProperty("botId")]
        public int? BotId { get; set; }

        [JsonProperty("botName")]
        public string BotName { get; set; }

        [JsonProperty("botStatus")]
        public string BotStatus { get; set; }
    }
}
