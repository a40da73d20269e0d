/*
 * JSON payload for saving a botflow version, naming the project and the content and giving a
 * version comment.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Payload for POST botflow/SaveVersion
    /// </summary>
    public class SaveBotflowVersionDto
    {
        [JsonProperty("projectId")]
        public int ProjectId { get; set; }

        [JsonProperty("contentId")]
        public int ContentId { get; set; }

        [JsonProperty("versionComment")]
        public string VersionComment { get; set; }

        /// <summary>
        /// Both this and BasedOnVersionId are nullable, so a request may leave them out and they
        /// stay null.
        /// </summary>
        [JsonProperty("versionNumber")]
        public int? VersionNumber { get; set; }

        [JsonProperty("basedOnVersionId")]
        public int? BasedOnVersionId { get; set; }
    }
}
