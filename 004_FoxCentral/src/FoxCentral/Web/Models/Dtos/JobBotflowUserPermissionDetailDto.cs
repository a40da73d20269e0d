/*
 * Full permission detail of a job botflow. Two flags open it to all designers or to all
 * participants, and three lists of FullUserViewModel objects hold the assigned, designer and
 * participant users.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Models.Dtos
{
    public class JobBotflowUserPermissionDetailDto
    {
        [JsonProperty("id")]
        public int JobBotflowId { get; set; }

        [JsonProperty("allDesignersAllowed")]
        public bool AllDesignersAllowed { get; set; }

        [JsonProperty("allParticipantsAllowed")]
        public bool AllParticipantsAllowed { get; set; }

        [JsonProperty("assignedUsers")]
        public IEnumerable<FullUserViewModel> AssignedUsers { get; set; }

        [JsonProperty("designerUsers")]
        public IEnumerable<FullUserViewModel> DesignerUsers { get; set; }

        [JsonProperty("participantUsers")]
        public IEnumerable<FullUserViewModel> ParticipantUsers { get; set; }
    }
}
