/*
 * String constants for role-based checks, each value identical to its field name.
 */
namespace FoxCentral.Infrastructure.Authentication;

public static class Role
{
    public const string Administrator = "Administrator";

    public const string Enabled = "Enabled";

    public const string ParticipantOrAdmin = "ParticipantOrAdmin";

    public const string DesignerOrAdmin = "DesignerOrAdmin";
}
