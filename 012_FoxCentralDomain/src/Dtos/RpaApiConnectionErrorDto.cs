/*
 * Returns the RPA API URL under the JSON key rpaApiUrl for a connection error.
 */
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class RpaApiConnectionErrorDto
{
    [JsonProperty("rpaApiUrl")]
    public string RpaApiUrl { get; set; }
}
