/*
 * Holds the state of one queued work item for a job instance, with AssignedToBot starting at -1.
 */
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.BackgroundServices;

using System.Collections.Generic;

public class QueuedWorkItem
{
    public int JobInstanceId { get; set; }

    public int WorkItemId { get; set; }

    public long TimeAssigned { get; set; }

    public WorkItemDto WorkItem { get; set; }

    public int AssignedToBot { get; set; } = -1;

    public HashSet<int> AllowedBotIds { get; set; }
        
    public bool IsPaused { get; set; }

    public bool IsParallel { get; set; }
}
