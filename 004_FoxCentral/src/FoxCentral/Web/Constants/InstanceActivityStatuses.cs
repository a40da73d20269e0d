/*
 * Status text for instance activity entries.
 */
namespace FoxCentral.Web.Constants
{
    public class InstanceActivityStatuses
    {
        /// <summary>
        /// Unknown serves as the fallback.
        /// </summary>
        public const string Queued = "Queued";
        public const string Running = "Running";
        public const string Failed = "Failed";
        public const string Completed = "Completed";
        public const string Paused = "Paused";
        public const string Terminated = "Terminated";
        public const string Unknown = "Unknown";
    }
}
