/*
 * Lists bot role combinations as separate sequential values from 0 to 5, not bit flags, so roles
 * cannot be combined with bitwise OR.
 */
namespace FoxCentral.Domain
{
    public enum BotRoleType
    {
        Unassigned,
        Developer,
        Attended,
        Unattended,
        DeveloperAndUnattended,
        AttendedAndUnattended,
        DeveloperAndAttendedAndUnattended = DeveloperAndUnattended,
        None = Unassigned,
        Developer_Unattended = DeveloperAndUnattended,
        Attended_Unattended = AttendedAndUnattended,
    }
}
