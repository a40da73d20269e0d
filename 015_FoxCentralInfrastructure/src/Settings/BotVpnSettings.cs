/*
 * Holds the bot VPN IP address string, bound from configuration by SettingsModule.
 */
namespace FoxCentral.Infrastructure.Settings;

public class BotVpnSettings
{
    public string IpAddress { get; set; }
}
