/*
 * In-memory scheduling state for a queued job instance: which bots may run it, whether it runs in
 * parallel, its inputs, the bots currently active and its work items tracked by id in queued,
 * active, canceled and finished collections. Every collection starts empty so it can be filled
 * without null checks; only InputVariables starts null.
 */
using System.Collections.Generic;
using FoxCentral.Domain;
using FoxCentral.Web.Constants;

namespace FoxCentral.Web.Models
{
    public class QueuedJobInstance
    {
        public int JobInstanceId { get; set; }
        public HashSet<int> AllowedBots { get; set; } = new HashSet<int>();
        public QueuedJobInstanceStatus Status { get; set; }
        public bool IsParallel { get; set; }
        public IList<InputVariable> InputVariables { get; set; }
        public List<JobInstanceBotData> ActiveBots { get; set; } = new List<JobInstanceBotData>();
        public Dictionary<int, JobInstanceWorkItemData> WorkItems { get; set; } = new Dictionary<int, JobInstanceWorkItemData>();
        /// <summary>
        /// A FIFO queue, so work item ids leave in the order they were enqueued; the other states
        /// are plain lists.
        /// </summary>
        public Queue<int> QueuedWorkItems { get; set; } = new Queue<int>();
        public List<int> ActiveWorkItems { get; set; } = new List<int>();
        public List<int> CanceledWorkItems { get; set; } = new List<int>();
        public List<int> FinishedWorkItems { get; set; } = new List<int>();
        public int JobId { get; set; }
    }
}
