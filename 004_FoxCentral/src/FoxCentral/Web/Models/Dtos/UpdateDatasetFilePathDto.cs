using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Update dataset file path DTO
    /// </summary>
    public class UpdateDatasetFilePathDto
    {
        /// <summary>
        /// The JSON property "id" maps to JobBotflowId.
        /// </summary>
        [JsonProperty("id")]
        public int JobBotflowId { get; set; }

        [JsonProperty("datasetFilePath")]
        public string DatasetFilePath { get; set; }
    }
}
