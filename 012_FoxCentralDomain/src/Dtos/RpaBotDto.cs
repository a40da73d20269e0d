/*
 * Describes a bot for JSON output: id, display name, user and machine names, status, version, who
 * added it and when, its role, and whether startup is allowed. Status and Version are plain
 * strings, while BotRole is an enum whose JSON form depends on the serializer settings.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class RpaBotDto
{
    [JsonProperty("id")]
    public int Id { get; set; }

    [JsonProperty("name")]
    public string Name { get; set; }

    [JsonProperty("userName")]
    public string UserName { get; set; }

    [JsonProperty("machineName")]
    public string MachineName { get; set; }

    [JsonProperty("status")]
    public string Status { get; set; }

    [JsonProperty("version")]
    public string Version { get; set; }

    [JsonProperty("addedBy")]
    public string AddedBy { get; set; }

    [JsonProperty("dateAdded")]
    public DateTimeOffset DateAdded { get; set; }

    [JsonProperty("botRole")]
    public BotRoleType BotRole { get; set; }

    [JsonProperty("allowStartup")]
    public bool AllowStartup { get; set; }
}
