/*
 * Carries the audit log retention period as one integer under the JSON key retentionPeriod.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class AuditLogSettingsDto
    {
        [JsonProperty("retentionPeriod")]
        public int RetentionPeriod { get; set; }
    }
}
