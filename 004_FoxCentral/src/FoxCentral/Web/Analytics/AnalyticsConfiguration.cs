/*
 * Bound from the Analytics configuration section; DefaultRegion applies when no region is
 * persisted.
 */
using Cytemex.Analytics.Services.Common.Enums;

namespace FoxCentral.Web.Analytics
{
    public class AnalyticsConfiguration
    {
        public string DefaultRegion { get; set; }
        public EnvironmentType Environment { get; set; }
        public string FlushCronSchedule { get; set; }
    }
}
