/*
 * Holds the licensing API base address and the endpoint strings for license, botflow, bot role,
 * certificate and version calls. It also carries two schedule strings and a cache lifetime, and
 * SettingsModule binds it from the LicensingApiSettings section.
 */
namespace FoxCentral.Infrastructure.Settings;

public class LicensingApiSettings
{
    private int licenseCacheTimeInSeconds;
    public string BaseAddress { get; set; }
    public string StateValidationEndpoint { get; set; }
    public string LicenseEndpoint { get; set; }
    public string AuthenticationEndpoint { get; set; }
    public string EncryptionCertificateEndpoint { get; set; }
    public string LicenseActivationEndpoint { get; set; }
    public string CertificateUpdateJobsSchedule { get; set; }
    public string LicenseBotflowRunsEndpoint { get; set; }
    public string LicenseBotflowDeletedEndpoint { get; set; }
    public string LicenseUpdateBotflowNameEndpoint { get; set; }
    public string LicenseUpdateBotflowsDeletedEndpoint { get; set; }
    public string LicenseUpdateProductVersionEndpoint { get; set; }
    public string LicenseBotflowPublishedEndpoint { get; set; }
    public string RPAVersionMapEndpoint { get; set; }
    public string BotRoleSyncBotsEndpoint { get; set; }
    public string BotRoleUpdateBotNameEndpoint { get; set; }
    public string LicenseBotflowSyncEndpoint { get; set; }
    public string BotRoleAddBotEndpoint { get; set; }
    public string BotRoleAddBotsEndpoint { get; set; }
    public string BotRoleRemoveBotEndpoint { get; set; }
    public string BotRoleUpdateBotRoleEndpoint { get; set; }
    public string BotVersionUpdateJobSchedule { get; set; }
    /// <summary>
    /// Values above 86400 seconds (one day) are clamped, so binding 100000 stores 86400 while 3600
    /// stays 3600. Values at or below the cap, including zero and negatives, are stored unchanged.
    /// </summary>
    public int LicenseCacheTimeInSeconds
    {
        get => licenseCacheTimeInSeconds;
        set => licenseCacheTimeInSeconds = value > 86400 ? 86400 : value;
    }
}
