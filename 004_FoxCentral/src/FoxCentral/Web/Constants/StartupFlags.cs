namespace FoxCentral.Web.Constants
{
    /// <summary>
    /// Bit masks to test against a startup flags integer; each new flag needs its own bit.
    /// </summary>
    public class StartupFlags
    {
        /// <summary>
        /// Mask denoting that a migration is required to update system jobs and instances to have a timezone where null.
        /// </summary>
        public const int UpdateSchedulesWithTimeZone = 0b_0000_0001;
    }
}
