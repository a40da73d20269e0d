/*
 * Wraps a sequence of botflow summaries under the JSON key botflows.
 */
using System.Collections.Generic;

using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class BotflowCollectionViewModel
    {
        [JsonProperty("botflows")]
        public IEnumerable<BotflowViewModel> Botflows { get; set; }
    }
}
