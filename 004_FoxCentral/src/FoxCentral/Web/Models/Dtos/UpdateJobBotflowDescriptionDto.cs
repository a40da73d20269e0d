using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Update job botflow task description DTO
    /// </summary>
    public class UpdateJobBotflowDescriptionDto
    {
        /// <summary>
        /// The JSON property "id" maps to JobBotflowId.
        /// </summary>
        [JsonProperty("id")]
        public int JobBotflowId { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }
    }
}
