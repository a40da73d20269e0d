/*
 * Holds a single domain name constant for protection certificates.
 */
namespace FoxCentral.Infrastructure.Constants;

public static class ProtectionCertificates
{
    public const string Domain = "protection.app.example";
}
