/*
 * One name and value pair; its id is written under the capitalised JSON key "Id".
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class AdditionalFieldViewModel
    {
        [JsonProperty("Id")]
        public int Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("value")]
        public string Value { get; set; }
    }
}
