/*
 * Work item states, from NotStarted (0, the default) to Paused (4).
 */
namespace FoxCentral.Domain
{
    public enum WorkItemStatus
    {
        NotStarted,
        Running,
        Completed,
        Failed,
        Paused,
    }
}
