/*
 * Summary records for botflows, serialized by Newtonsoft.Json under camelCase names. The result
 * wrapper holds a count next to the list, and each entry has its task, action, variable, list and
 * connection counts.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class BotflowMetadataDto
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        [JsonProperty("taskCount")]
        public int TaskCount { get; set; }

        [JsonProperty("actionCount")]
        public int ActionCount { get; set; }

        [JsonProperty("variableCount")]
        public int VariableCount { get; set; }

        [JsonProperty("listCount")]
        public int ListCount { get; set; }

        [JsonProperty("connectionCount")]
        public int ConnectionCount { get; set; }
    }

    public class BotflowMetadataResultDto
    {
        /// <summary>
        /// A plain settable value that nothing in this type derives from Botflows.
        /// </summary>
        [JsonProperty("botflowCount")]
        public int BotflowCount { get; set; }

        [JsonProperty("botflows")]
        public IList<BotflowMetadataDto> Botflows { get; set; }
    }
}
