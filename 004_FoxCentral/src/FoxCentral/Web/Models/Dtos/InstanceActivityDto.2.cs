/*
 * One activity row for a work item of an instance, with text fields ready for display; Occurred
 * and Message may be null.
 */
namespace FoxCentral.Web.Models.Dtos;

public class InstanceActivityDto
{
    public string InstanceStatus { get; set; } = null!;
    public string WorkItemContent { get; set; } = null!;
    public int RetryCount { get; set; }
    public string BotRoleName { get; set; } = null!;
    public string VmHost { get; set; } = null!;
    public string Status { get; set; } = null!;
    public string LastActivity { get; set; } = null!;
    public string? Occurred { get; set; }
    public string? Message { get; set; }
}
