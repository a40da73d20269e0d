/*
 * Supplies display text for bots and checks that a connecting bot's reported machine name matches
 * the address its socket came from. Names for non-Standard roles include the machine name. Status
 * shows the stored value while the bot is connected, and an offline duration otherwise. The check
 * resolves the remote address to a host name, using this machine's own name for local addresses
 * and reverse DNS for others. On a mismatch it logs and broadcasts a warning, and two options can
 * turn the check off.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Services.BroadcastEvents;
using FoxCentral.Web.StartupConfiguration.Config.AppSettings;
using Microsoft.Extensions.Options;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace FoxCentral.Web.Helpers;

public class BotHelper : IBotHelper
{
    private readonly IBroadcastEventProvider _broadcastEventProvider;
    private readonly IRpaLogger _rpaLogger;
    private readonly bool _macValidationBypass;
    private readonly bool _multipleBotMachinesPerUser;

    public BotHelper(IRpaLogger rpaLogger,
        IOptions<AllowNonAdfsUsersOptions> allowNonAdfsUsersOptions,
        IBroadcastEventProvider broadcastEventProvider)
    {
        _broadcastEventProvider = broadcastEventProvider;
        _rpaLogger = rpaLogger;

        _macValidationBypass = allowNonAdfsUsersOptions.Value.MacValidationBypass;
        _multipleBotMachinesPerUser = allowNonAdfsUsersOptions.Value.MultipleBotMachinesPerUser;
    }

    public string GetBotName(Bot bot)
    {
        // The Standard role shows only the username; any other role adds the machine name, e.g.
        // "user1 (Machine: PC7)".
        return bot.RoleName != BotRoleLicenseType.Standard
            ? $"{bot.Username} (Machine: {bot.MachineName})"
            : bot.Username;
    }

    public string GetBotStatus(Bot bot)
    {
        return bot.IsConnected ? bot.Status : GetOfflineStatus(bot.LastSeen);
    }

    public string GetOfflineStatus(DateTimeOffset lastSeen)
    {
        // lastSeen minus now is negative for a past time; the duration is printed without a sign
        // and whole days count as hours, so 26h30m shows as "26h30m".
        var offlineFor = (lastSeen.ToUniversalTime() - DateTime.UtcNow).Duration();
        return $"Offline for {(long)offlineFor.TotalHours:00}h{offlineFor.Minutes:00}m";
    }

    public bool ShouldSkipBotMachineNameValidation(IPAddress botIpAddress)
    {
        // The bypass option always skips the check; the multiple-machines option skips it only for
        // loopback addresses.
        return _macValidationBypass || (_multipleBotMachinesPerUser && IPAddress.IsLoopback(botIpAddress));
    }

    public Task<bool> IsLocalMachineIp(IPAddress ipAddress)
    {
        if (IPAddress.IsLoopback(ipAddress))
            return Task.FromResult(true);

        // Compares against every unicast address on every network interface, synchronously, and
        // wraps the answer in a completed task.
        var isLocal = NetworkInterface.GetAllNetworkInterfaces()
            .SelectMany(ni => ni.GetIPProperties().UnicastAddresses)
            .Any(ua => ua.Address.Equals(ipAddress));

        return Task.FromResult(isLocal);
    }

    public async Task<bool> ValidateConnectionMachineName(string netBiosName, IPAddress remoteIp)
    {
        var originMachineName = await GetOriginMachineName(remoteIp);
        // Ignores case; a failed lookup yields null, which never equals a non-null name.
        var isSameMachine = string.Equals(netBiosName, originMachineName, StringComparison.OrdinalIgnoreCase);

        if (!isSameMachine)
        {
            _rpaLogger.LogWarning($"Machine name mismatch from <{remoteIp}> -> Machine name originating from <{netBiosName}>");
            _broadcastEventProvider.BroadcastConnectionWarning($"Logical Error: NwC machinename param does not match socket origin. NwCMachineName='{netBiosName}' socketOrigin='{remoteIp}'");
        }

        return isSameMachine;
    }

    private async Task<string?> GetOriginMachineName(IPAddress remoteIp)
    {
        if (await IsLocalMachineIp(remoteIp))
            return Environment.MachineName;

        try
        {
            var hostEntry = await Dns.GetHostEntryAsync(remoteIp);
            // Keeps only the first label of the host name, the part before the first dot.
            return hostEntry.HostName.Split('.')[0];
        }
        catch (SocketException)
        {
            // Only a SocketException from the lookup lands here; other exceptions reach the
            // caller.
            return null;
        }
    }
}
