/*
 * Records one work item of a job instance, the bot it is assigned to and the assignment time as a
 * long.
 */
namespace FoxCentral.Web.Models
{
    public class JobInstanceWorkItemData
    {
        public int JobInstanceId { get; set; }
        public int WorkItemId { get; set; }
        /// <summary>
        /// Defaults to -1, not 0, until a bot id is set.
        /// </summary>
        public int AssignedToBot { get; set; } = -1;
        public long TimeAssigned { get; set; }
    }
}
