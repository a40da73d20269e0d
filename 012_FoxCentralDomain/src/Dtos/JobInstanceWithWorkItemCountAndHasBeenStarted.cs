/*
 * Wraps a job instance entity with its work item count and a flag saying whether it has started.
 */
namespace FoxCentral.Domain.Dtos
{
    public class JobInstanceWithWorkItemCountAndHasBeenStarted
    {
        public JobInstance Instance { get; set; }

        public int WorkItemCount { get; set; }

        public bool HasBeenStarted { get; set; }
    }
}
