/*
 * Describes one audit log event for JSON exchange, with each property mapped to a camelCase key
 * through Newtonsoft attributes. The event kind travels as a plain integer and the bot role as a
 * string. Machine, domain, application and operating-system text fields sit alongside them, and
 * nothing here checks or fills any value.
 */
using FoxCentral.Domain;

using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class AuditLogEventDto
    {
        [JsonProperty("type")]
        public int Type { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        [JsonProperty("detailOne")]
        public string DetailOne { get; set; }

        [JsonProperty("detailTwo")]
        public string DetailTwo { get; set; }

        [JsonProperty("machineName")]
        public string MachineName { get; set; }

        [JsonProperty("domain")]
        public string Domain { get; set; }

        [JsonProperty("applicationName")]
        public string ApplicationName { get; set; }

        [JsonProperty("applicationVersion")]
        public string ApplicationVersion { get; set; }

        [JsonProperty("osName")]
        public string OsName { get; set; }

        [JsonProperty("osVersion")]
        public string OsVersion { get; set; }

        [JsonProperty("botRole")]
        public string BotRole { get; set; }
    }
}
