/*
 * String names of the events exchanged with FoxCentral, covering work items, pre-tasks,
 * post-tasks, pause, cancel and continue, resets, restarts and status requests. The work item,
 * pre-task and post-task events each also have an Ids form.
 */
namespace FoxCentral.Integration.Models
{
    public class FoxCentralEvents
    {
        public const string ReceiveWorkItemEventName = "ReceiveWorkItem";
        public const string ReceiveWorkItemIdsEventName = "ReceiveWorkItemIds";

        /// <summary>
        /// The string value is what gets sent, not the constant's name: these job instance events
        /// are named ReceiveWorkItemPreTask and ReceiveWorkItemPostTask.
        /// </summary>
        public const string ReceiveJobInstancePreTaskEventName = "ReceiveWorkItemPreTask";
        public const string ReceiveJobInstancePreTaskIdsEventName = "ReceiveWorkItemPreTaskIds";

        public const string ReceiveJobInstancePostTaskEventName = "ReceiveWorkItemPostTask";
        public const string ReceiveJobInstancePostTaskIdsEventName = "ReceiveWorkItemPostTaskIds";

        public const string PauseEventName = "Pause";
        public const string CancelEventName = "Cancel";
        public const string ContinueEventName = "Continue";

        public const string ResetBotEventName = "ResetBot";

        public const string RestartRpaEventName = "RestartRpaCentral";

        public const string StatusUpdateRequestEventName = "StatusUpdateRequest";
    }
}
