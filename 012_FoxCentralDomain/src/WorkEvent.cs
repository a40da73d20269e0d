/*
 * Records one status step by a bot on a work item, with a required FoxEvent and an optional
 * ResultData. Bot, WorkItem and FoxEvent each have both a navigation property and an id.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using FoxCentral.Integration.Models;

namespace FoxCentral.Domain
{
    public class WorkEvent
    {
        public int Id { get; set; }

        [Required]
        public Bot Bot { get; set; }

        public int BotId { get; set; }

        [Required]
        public virtual WorkItem WorkItem { get; set; }

        public int WorkItemId { get; set; }

        public WorkEventType Status { get; set; }

        [Required]
        public FoxEvent FoxEvent { get; set; }

        public int FoxEventId { get; set; }

        public ResultData ResultData { get; set; }
    }
}
