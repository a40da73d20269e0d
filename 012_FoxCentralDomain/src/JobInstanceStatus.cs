/*
 * Holds job run states whose values 0 to 2 match the first three members of JobInstanceEventType.
 */
namespace FoxCentral.Domain
{
    public enum JobInstanceStatus
    {
        Continued,
        Canceled,
        Paused,
    }
}
