/*
 * Compact permission settings for a job botflow: the all-designers and all-participants flags, and
 * a list of user ids in place of full user objects.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Job botflow user permission of all details - DTO
    /// </summary>
    public class JobBotflowUserPermissionDto
    {
        [JsonProperty("id")]
        public int JobBotflowId { get; set; }

        [JsonProperty("allDesignersAllowed")]
        public bool AllDesignersAllowed { get; set; }

        [JsonProperty("allParticipantsAllowed")]
        public bool AllParticipantsAllowed { get; set; }

        [JsonProperty("userIds")]
        public IEnumerable<int> UserIds { get; set; }
    }
}
