using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Update job botflow task name DTO
    /// </summary>
    public class UpdateJobBotflowNameDto
    {
        /// <summary>
        /// The JSON property "id" maps to JobBotflowId; the name travels as "name".
        /// </summary>
        [JsonProperty("id")]
        public int JobBotflowId { get; set; }

        [JsonProperty("name")]
        public string JobBotflowName { get; set; }
    }
}
