/*
 * Botflow version limits and counts, named through System.Text.Json attributes, so these camelCase
 * keys apply only with that serializer and not with Newtonsoft.
 */
using System.Text.Json.Serialization;

namespace FoxCentral.Web.Models.ViewModels
{
    public class BotflowVersionInfoViewModel
    {
        [JsonPropertyName("maxBotflowVersions")]
        public int MaxBotflowVersions { get; set; }

        [JsonPropertyName("enforceMaxBotflowVersions")]
        public bool EnforceMaxBotflowVersions { get; set; }

        [JsonPropertyName("lastBotflowVersion")]
        public int LastBotflowVersion { get; set; }

        [JsonPropertyName("currentBotflowVersionCount")]
        public int CurrentBotflowVersionCount { get; set; }
    }
}
