/*
 * Records a WorkItemStatus change on a work item and requires a FoxEvent.
 */
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Domain
{
    public class WorkItemEvent
    {
        public int Id { get; set; }

        public WorkItem WorkItem { get; set; }

        public WorkItemStatus Status { get; set; }

        [Required]
        public FoxEvent FoxEvent { get; set; }
    }
}
