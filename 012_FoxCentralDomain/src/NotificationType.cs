/*
 * Ranks notifications 0 to 2, with Info an alias of Information.
 */
namespace FoxCentral.Domain
{
    public enum NotificationType
    {
        Information,
        Warning,
        Error,
        Info = Information,
    }
}
