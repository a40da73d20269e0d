/*
 * Feature flag names checked through IFeatureManager; StateManagement gates
 * StateValidationClient's sends.
 */
namespace FoxCentral.Infrastructure.Constants;

public static class Features
{
    public const string StateManagement = "StateManagement";
    public static class SSL
    {
        public static string CustomCertificate = "CustomCertificates";
    }
}
