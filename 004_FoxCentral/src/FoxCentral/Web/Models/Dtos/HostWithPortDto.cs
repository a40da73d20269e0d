/*
 * Adds a port to HostDto, so the JSON has both hostName and port.
 */
using Newtonsoft.Json;
using System.Diagnostics.CodeAnalysis;

namespace FoxCentral.Web.Models.Dtos
{
    [ExcludeFromCodeCoverage]
    public class HostWithPortDto : HostDto
    {
        [JsonProperty("port")]
        public int Port { get; set; }
    }
}
