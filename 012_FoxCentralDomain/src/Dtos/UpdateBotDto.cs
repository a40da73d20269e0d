/*
 * Renames a bot by carrying its id and a required name, which validation rejects when null or
 * empty.
 */
using System.ComponentModel.DataAnnotations;
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class UpdateBotDto
{
    [JsonProperty("id")]
    public int Id { get; set; }

    [Required]
    [JsonProperty("name")]
    public string Name { get; set; }
}
