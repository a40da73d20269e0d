/*
 * Picks an instance's latest callback event by event time and maps work event statuses to CSS
 * classes, with only Error highlighted.
 */
using FoxCentral.Domain;

namespace FoxCentral.Web.Helpers
{
    public class JobInstanceHelper : IJobInstanceHelper
    {
        /// <summary>
        /// Returns null when the instance has no callback events.
        /// </summary>
        public NwcCallbackEvent GetMostRecentEvent(JobInstance instanceWithCallbackEvents)
        {
            // Order descending by the event time, in case that they are not ordered
            return instanceWithCallbackEvents.NwcCallbackEvents.OrderByDescending(nce => nce.FoxEvent.EventTime).FirstOrDefault();
        }

        public string GetWorkEventStatusDisplayClass(WorkEventType status)
        {
            if (status == WorkEventType.Error)
            {
                return "text-danger";
            }
            else
            {
                return "text-none";
            }
        }
    }
}
