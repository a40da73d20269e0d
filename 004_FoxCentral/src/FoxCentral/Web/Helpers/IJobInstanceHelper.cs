/*
 * Picks an instance's most recent callback event, and a display class for a work event status.
 */
using FoxCentral.Domain;

namespace FoxCentral.Web.Helpers;

public interface IJobInstanceHelper
{
    NwcCallbackEvent GetMostRecentEvent(JobInstance instanceWithCallbackEvents);
    string GetWorkEventStatusDisplayClass(WorkEventType status);
}
