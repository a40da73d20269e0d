/*
 * Carries a bot id and a new role; DisplayName makes validation messages refer to the role field
 * as Bot role.
 */
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class UpdateBotRoleDto
{
    [JsonProperty("id")]
    public int Id { get; set; }

    [DisplayName("Bot role")]
    [Required]
    public BotRoleType BotRole { get; set; }
}
