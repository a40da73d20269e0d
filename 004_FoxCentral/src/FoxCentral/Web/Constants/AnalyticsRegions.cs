/*
 * Display names for analytics regions, with Unknown as the fallback label.
 */
namespace FoxCentral.Web.Constants
{
    public class AnalyticsRegions
    {
		public const string NEU = "Northern Europe";
		public const string AUS = "Australia";
		public const string WUS = "Western United States";
		public const string JAE = "Eastern Japan";
		public const string Unknown = "Unknown";
	}
}
