/*
 * Holds the bot status check period in milliseconds, bound by SettingsModule.
 */
namespace FoxCentral.Infrastructure.Settings;

public class BotStatusCheckSettings
{
    public int MillisecondPeriod { get; set; }
}
