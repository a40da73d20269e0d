/*
 * String constants naming the valid-license and edition checks, each value spelling its own field
 * name.
 */
namespace FoxCentral.Infrastructure.Authentication;

public static class License
{
    public const string Valid = "ValidLicense";

    public const string NotBotEdition = "NotBotEdition";

    public const string NotStandardEdition = "NotStandardEdition";
}
