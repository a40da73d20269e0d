using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Botflow Run data transfer object to be create a job botflow instance
    /// "botflowId":        Botflow Id
    /// "botflowFileName":  File name of the botflow json
    /// "numberOfRuns":     Number of times the botflow should be executed on the Bot
    /// "machineName":      Machine name where to execute the botflow
    /// "domain":           Bot domain
    /// "published":        Instance botflow run published or not?
    /// </summary>
    public class BotflowRunDataDto
    {
        /// <summary>
        /// This identifies the botflow to instantiate.
        /// </summary>
        [JsonProperty("botflowId")]
        public int BotflowId { get; set; }

        /// <summary>
        /// This is the file name of the botflow JSON.
        /// </summary>
        [JsonProperty("botflowFileName")]
        public string BotflowFileName { get; set; }

        /// <summary>
        /// This is how many times the bot should execute the botflow; it is not range-checked here,
        /// so zero or negative values pass through.
        /// </summary>
        [JsonProperty("numberOfRuns")]
        public int NumberOfRuns { get; set; }

        /// <summary>
        /// Machine name and domain together name the bot that runs it.
        /// </summary>
        [JsonProperty("machineName")]
        public string MachineName { get; set; }

        [JsonProperty("domain")]
        public string Domain { get; set; }

        /// <summary>
        /// Published marks whether the created instance run is published.
        /// </summary>
        [JsonProperty("published")]
        public bool Published { get; set; }
    }
}
