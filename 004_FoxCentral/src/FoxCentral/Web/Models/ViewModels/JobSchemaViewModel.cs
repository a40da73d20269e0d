/*
 * Pairs the input and output schema descriptions of a job. Each description starts with an empty
 * properties object and an empty required list, so they serialize as {} and [] rather than null.
 */
using System.Collections.Generic;

using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class JobSchemaViewModel
    {
        [JsonProperty("inputs")]
        public JobSchemaDto Inputs { get; set; }

        [JsonProperty("outputs")]
        public JobSchemaDto Outputs { get; set; }
    }

    public class JobSchemaDto
    {
        [JsonProperty("title")]
        public string Title { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("properties")]
        public object Properties { get; set; } = new object();

        [JsonProperty("required")]
        public List<string> Required { get; set; } = new List<string>();
    }
}
