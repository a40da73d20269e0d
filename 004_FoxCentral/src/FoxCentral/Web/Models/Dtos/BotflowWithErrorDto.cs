/*
 * Reports a botflow error string, with JobBotflowId serialized under the JSON name id.
 */
namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Botflow with error result
    /// </summary>
    public class BotflowWithErrorDto
    {
        [Newtonsoft.Json.JsonProperty("id")]
        public int JobBotflowId { get; set; }

        [Newtonsoft.Json.JsonProperty("botflowError")]
        public string BotflowError { get; set; }
    }
}
