/*
 * Status labels shown for job instances.
 */
namespace FoxCentral.Web.Constants
{
    public class JobInstanceViewStatus
    {
        public const string Finished = "Completed";
		public const string Paused = nameof(Paused);
        /// <summary>
        /// Cancelled maps to "Canceled", Finished maps to "Completed" and Idle maps to "Not
        /// queued".
        /// </summary>
        public const string Cancelled = "Canceled";
        public const string FinishedEarly = "Finished early";
        public const string Running = "Running";
        public const string Idle = "Not queued";
        public const string WaitingForBot = "Waiting for available bots...";
	}
}
