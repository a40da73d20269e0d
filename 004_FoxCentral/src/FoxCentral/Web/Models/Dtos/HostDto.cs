/*
 * Carries a host name, serialized as hostName, and is the base class of HostWithPortDto.
 */
using Newtonsoft.Json;
using System.Diagnostics.CodeAnalysis;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Host name - DTO
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class HostDto
    {
        [JsonProperty("hostName")]
        public string HostName { get; set; }
    }
}
