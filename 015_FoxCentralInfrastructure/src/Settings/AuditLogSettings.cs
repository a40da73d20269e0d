/*
 * Carries the audit-log purge schedule string, bound from configuration by SettingsModule.
 */
namespace FoxCentral.Infrastructure.Settings;

public class AuditLogSettings
{
    public string PurgeSchedule { get; set; }
}
