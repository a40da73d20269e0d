/*
 * Declares recording analytics events and flushing them. Four overloads take an
 * AnalyticsEventData, with no attachment or one given as an object, a JObject or a JSON string,
 * and return a TalonData. The fifth takes raw event JSON and returns nothing. Flush reports a
 * FlushResult.
 */
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IWelbeVoServicesClient
    {
        TalonData RecordEvent(AnalyticsEventData eventData);

        TalonData RecordEvent(AnalyticsEventData eventData, object attachmentObject);

        TalonData RecordEvent(AnalyticsEventData eventData, JObject attachmentObject);

        TalonData RecordEvent(AnalyticsEventData eventData, string attachmentJson);

        void RecordEvent(string eventDataJson, string attachmentJson);

        Task<FlushResult> Flush();
    }
}
