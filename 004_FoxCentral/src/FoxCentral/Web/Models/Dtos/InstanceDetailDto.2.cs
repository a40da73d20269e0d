/*
 * Detail view of one job instance: counts by outcome, dates already formatted as text, the dataset
 * link and who ran it.
 */
namespace FoxCentral.Web.Models.Dtos;

public class InstanceDetailDto
{
    public int Id { get; set; }
    public int JobId { get; set; }
    /// <summary>
    /// Nullable, so an unknown total can be told apart from zero.
    /// </summary>
    public int? TotalWorkItems { get; set; }
    public int FailuresAllowed { get; set; }
    public int SuccessfulCount { get; set; }
    public int PendingCount { get; set; }
    public int FailedCount { get; set; }
    public int RawCount { get; set; }
    public string JobName { get; set; } = null!;
    public string InstanceStatus { get; set; } = null!;
    public string StartDate { get; set; } = null!;
    public string CompletedDate { get; set; } = null!;
    public int? DatasetId { get; set; }
    public string? RunBy { get; set; }
    public string OriginatorFullName { get; set; } = null!;
    public bool HasBeenStarted { get; set; }
}
