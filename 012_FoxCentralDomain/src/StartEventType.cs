/*
 * Says how a run starts; Schedule is an alias of Scheduled, value 1.
 */
namespace FoxCentral.Domain
{
    public enum StartEventType
    {
        Manual,
        Scheduled,
        NewFile,
        Schedule = Scheduled
    }
}
