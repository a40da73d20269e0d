/*
 * Display text for bots, and the checks that match a connecting bot's machine name to its network
 * address.
 */
using FoxCentral.Domain;
using System.Net;

namespace FoxCentral.Web.Helpers;

public interface IBotHelper
{
    string GetBotStatus(Bot bot);
    string GetOfflineStatus(DateTimeOffset lastSeen);
    string GetBotName(Bot bot);
    bool ShouldSkipBotMachineNameValidation(IPAddress botIpAddress);
    Task<bool> IsLocalMachineIp(IPAddress ipAddress);
    Task<bool> ValidateConnectionMachineName(string netBiosName, IPAddress remoteIp);
}
