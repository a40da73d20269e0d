/*
 * Summary of one botflow, holding its id, name and published flag under camelCase JSON keys.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class BotflowViewModel
    {
        [JsonProperty("botflowId")]
        public int BotflowId { get; set; }

        [JsonProperty("botflowName")]
        public string BotflowName { get; set; }

        [JsonProperty("isPublished")]
        public bool IsPublished { get; set; }
    }
}
