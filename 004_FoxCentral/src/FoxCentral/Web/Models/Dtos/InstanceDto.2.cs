/*
 * Row in a job instance list: status, counts by outcome including terminated, work item count, and
 * optional manager and completion date text.
 */
namespace FoxCentral.Web.Models.Dtos;

public class InstanceDto
{
    public int Id { get; set; }
    public int JobId { get; set; }
    public int? DatasetId { get; set; }
    public string JobName { get; set; } = null!;
    public string InstanceStatus { get; set; } = null!;
    public int SuccessfulCount { get; set; }
    public int PendingCount { get; set; }
    public int FailedCount { get; set; }
    public int TerminatedCount { get; set; }
    public int RawCount { get; set; }
    public string? Manager { get; set; }
    public string? CompleteDate { get; set; }
    public int WorkItemCount { get; set; }
    public bool HasBeenStarted { get; set; }
}
