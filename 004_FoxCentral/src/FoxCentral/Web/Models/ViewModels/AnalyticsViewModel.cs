/*
 * Form model for analytics settings: an isolation id, an on/off flag, a region and a token.
 * DisplayName attributes give labels to three fields; ShouldSendAnalytics has none.
 */
using System.ComponentModel;

namespace FoxCentral.Web.Models.ViewModels
{
    public class AnalyticsViewModel
    {
        [DisplayName("Isolation Id")]
        public string IsolationId { get; set; }

        public bool ShouldSendAnalytics { get; set; }

        [DisplayName("Data center")]
        public string AnalyticsRegion { get; set; }

        [DisplayName("Token")]
        public string Token { get; set; }
    }
}
