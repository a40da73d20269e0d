/*
 * Links a job instance id to an optional bot event status, with a static factory for an empty
 * value.
 */
using FoxCentral.Domain;

namespace FoxCentral.Web.Models
{
    public class BotWorkContext
    {
        public int JobInstanceId { get; set; }
        public BotEventType? Status { get; set; }

        public BotWorkContext() { }

        public BotWorkContext(int jobInstanceId, BotEventType status)
        {
            JobInstanceId = jobInstanceId;
            Status = status;
        }

        /// <summary>
        /// Generate an empty BotWorkContext
        /// </summary>
        public static BotWorkContext Empty()
        {
            // An id of -1 with a null Status marks the empty context; new BotWorkContext() would
            // give 0 and null, so callers must compare against these exact values.
            return new BotWorkContext
            {
                JobInstanceId = -1,
                Status = null
            };
        }
    }
}
