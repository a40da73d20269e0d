using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos
{
    /// <summary>
    /// An input variable of a job's botflow, as the job's input form needs it.
    /// </summary>
    public class InputVariableDto
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("dataType")]
        public CVariableDataType DataType { get; set; }

        [JsonProperty("isRequired")]
        public bool IsRequired { get; set; }
    }
}
