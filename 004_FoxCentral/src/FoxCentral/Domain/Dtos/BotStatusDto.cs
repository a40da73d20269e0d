/*
 * Describes one bot's live state for display: its identity, connection and upgrade flags, and the
 * job instance and work item it is currently on.
 */
using FoxCentral.Web.Constants;

namespace FoxCentral.Domain.Dtos;

public class BotStatusDto
{
    /// <summary>
    /// Sentinel meaning the bot has no job instance; JobInstanceId starts at this value until it is
    /// set.
    /// </summary>
    private const int NoJobInstance = -1;

    public int Id { get; set; }
    public string Name { get; set; } = null!;
    public string MachineName { get; set; } = null!;
    public bool EnabledFlag { get; set; }
    public BotSecurityStatus SecurityStatus { get; set; }
    public string Status { get; set; } = null!;
    public int JobInstanceId { get; set; } = NoJobInstance;
    public string JobInstanceStatus { get; set; } = null!;
    public int? WorkItemId { get; set; }
    public string WorkItemStatus { get; set; } = null!;
    public string Step { get; set; } = null!;
    public bool IsConnected { get; set; }
    public string LastSeen { get; set; } = null!;
    public bool NeedsUpgrade { get; set; }
    public JobInstanceBotStatus? ExpectedState { get; set; }
}
