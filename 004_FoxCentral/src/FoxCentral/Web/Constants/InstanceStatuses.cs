/*
 * Status text for instances.
 */
namespace FoxCentral.Web.Constants
{
    public class InstanceStatuses
    {
        public const string Completed = "Completed";
        public const string Paused = "Paused";
        public const string Running = "Running";
        public const string Queued = "Queued";
        public const string Failed = "Failed";
        public const string Terminated = "Terminated";
        /// <summary>
        /// Same text as BotStatuses.NeedsAttention.
        /// </summary>
        public const string NeedsAttention = "Needs attention";
    }
}
