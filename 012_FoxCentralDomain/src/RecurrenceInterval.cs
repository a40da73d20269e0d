/*
 * Time unit for a schedule's Interval, from Minutes at 0 to Months at 4.
 */
namespace FoxCentral.Domain
{
    public enum RecurrenceInterval
    {
        Minutes,
        Hours,
        Days,
        Weeks,
        Months,
    }
}
