/*
 * User roles; Designer is 0, so it is the default value.
 */
namespace FoxCentral.Domain
{
    public enum UserRole
    {
        Designer,
        Administrator,
        Participant,
    }
}
