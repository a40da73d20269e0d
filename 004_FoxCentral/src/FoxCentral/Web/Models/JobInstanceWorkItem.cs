/*
 * Work item payloads. JobInstanceWorkItemData carries what is handed out for a work item, optional
 * input variables included. InstanceActivityWorkItemData carries what the activity view shows,
 * including the dataset row id and status.
 */
using NorroVex;

namespace FoxCentral.Web.Models;

public class JobInstanceWorkItemData
{
    public List<CVar>? InputVariables { get; set; }
    public string WorkItemContent { get; set; } = null!;
    public int JobInstanceId { get; set; }
    public int WorkItemId { get; set; }
    public bool IsRetry { get; set; }
    public int RetryCount { get; set; }
    public int LastWorkEventId { get; set; }
}

public class InstanceActivityWorkItemData
{
    public string WorkItemContent { get; set; } = null!;
    public int? DatasetRowId { get; set; }
    public int WorkItemId { get; set; }
    public string InstanceStatus { get; set; } = null!;
    public bool IsRetry { get; set; }
    public int RetryCount { get; set; }
    public int LastWorkEventId { get; set; }
    /// <summary>
    /// The status is stored as an int, not as a name.
    /// </summary>
    public int WorkItemStatus { get; set; }
}
