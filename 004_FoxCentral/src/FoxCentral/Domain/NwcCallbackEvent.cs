/*
 * Persisted record of one callback for a work item and job instance. It holds the callback type,
 * status, message, time, try count and target address, with an optional success time and message.
 * The annotations limit Status to 20 characters and CallbackAddress to 200, and make the address
 * required. An instance is either filled through the full constructor or refreshed from another
 * instance with UpdateFromData.
 */
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace FoxCentral.Domain;

public class NwcCallbackEvent
{
    public int Id { get; set; }

    public int NwcCallbackType { get; set; }

    [MaxLength(20)]
    public string Status { get; set; } = null!;

    public string? Message { get; set; }

    public DateTimeOffset Occurred { get; set; }

    public DateTimeOffset? NwcCallbackSuccess { get; set; }

    public int Tries { get; set; }

    public virtual string? NwcCallbackSuccessMessage { get; set; }

    [Required]
    [MaxLength(200)]
    public string CallbackAddress { get; set; } = null!;

    public int WorkItemId { get; set; }

    public int JobInstanceId { get; set; }

    public virtual WorkItem? WorkItem { get; set; }

    public virtual JobInstance? JobInstance { get; set; }

    /// <summary>
    /// Leaves every property at its default, so the non-nullable strings stay null until they are
    /// assigned.
    /// </summary>
    public NwcCallbackEvent()
    {
    }

    /// <summary>
    /// Sets every property except Id. The foreign key ids and the navigation objects are passed
    /// separately, so callers must keep each pair consistent.
    /// </summary>
    public NwcCallbackEvent(int nwcCallbackType, string status, string? message, DateTimeOffset occurred, int tries,
        string? nwcCallbackSuccessMessage, string callbackAddress, int workItemId, int jobInstanceId,
        DateTimeOffset? nwcCallbackSuccess,
        WorkItem? workItem, JobInstance? jobInstance)
    {
        NwcCallbackType = nwcCallbackType;
        Status = status;
        Message = message;
        Occurred = occurred;
        Tries = tries;
        NwcCallbackSuccessMessage = nwcCallbackSuccessMessage;
        CallbackAddress = callbackAddress;
        WorkItemId = workItemId;
        JobInstanceId = jobInstanceId;
        NwcCallbackSuccess = nwcCallbackSuccess;
        WorkItem = workItem;
        JobInstance = jobInstance;
    }

    /// <summary>
    /// Copies every property except Id from the given instance, navigation objects included, so
    /// this object keeps its own key while taking the other's values.
    /// </summary>
    public void UpdateFromData(NwcCallbackEvent target)
    {
        NwcCallbackType = target.NwcCallbackType;
        Status = target.Status;
        Message = target.Message;
        Occurred = target.Occurred;
        NwcCallbackSuccess = target.NwcCallbackSuccess;
        Tries = target.Tries;
        NwcCallbackSuccessMessage = target.NwcCallbackSuccessMessage;
        CallbackAddress = target.CallbackAddress;
        WorkItemId = target.WorkItemId;
        JobInstanceId = target.JobInstanceId;
        WorkItem = target.WorkItem;
        JobInstance = target.JobInstance;
    }
}
