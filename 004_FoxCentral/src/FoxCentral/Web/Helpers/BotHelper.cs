/*
 * Derives display names and status text for bots, and checks that a connecting bot's claimed
 * machine name matches its remote IP. Status combines flags on the Bot entity with live connection
 * state from the connection lookup service and processing state from the work tracker. When none
 * of those apply, it falls back to an offline duration computed from the last activity time.
 * Connection validation first exempts IPs that match VPN addresses or ranges parsed in the
 * constructor from a semicolon-separated setting. It then exempts loopback or local-host
 * addresses, and otherwise requires a DNS lookup of the machine name to return the remote IP.
 */
using FoxCentral.Integration.Models.Constants;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.SignalR;
using FoxCentral.Domain;
using System.Diagnostics.CodeAnalysis;
using System.Net;
using System.Net.Sockets;
using System.Text;
using NetTools;

namespace FoxCentral.Web.Helpers
{
    public class BotHelper : IBotHelper
    {
        private readonly IBotConnectionLookupService botConnectionLookupService;
        private readonly IWorkTracker workTracker;
        private readonly BotVpnSettings botVpnSettings;
        private readonly ILogger<BotHelper> logger;
        /// <summary>
        /// PopulateVpns creates both VPN lists during construction, so they are not null
        /// afterwards. They stay empty when the setting is blank or no entry parses.
        /// </summary>
        private IList<IPAddress> vpnAddresses;
        private IList<IPAddressRange> vpnIpRanges;

        public BotHelper(
            IBotConnectionLookupService botConnectionLookupService,
            IWorkTracker workTracker,
            BotVpnSettings botVpnSettings,
            ILoggerFactory loggerFactory)
        {
            this.botConnectionLookupService = botConnectionLookupService ?? throw new ArgumentNullException(nameof(botConnectionLookupService));
            this.workTracker = workTracker ?? throw new ArgumentNullException(nameof(workTracker));
            this.botVpnSettings = botVpnSettings ?? throw new ArgumentNullException(nameof(botVpnSettings));
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            this.logger = loggerFactory.CreateLogger<BotHelper>();
            // Must run in the constructor because ShouldSkipBotMachineNameValidation enumerates
            // both lists without null checks.
            PopulateVpns();
        }

        public string GetBotName(Bot bot)
        {
            // A bot without a user name or machine name gets an empty name, even when Name is set.
            if (bot == null
                || string.IsNullOrWhiteSpace(bot.UserName)
                || string.IsNullOrWhiteSpace(bot.MachineName))
            {
                return string.Empty;
            }

            if (!string.IsNullOrWhiteSpace(bot.Name))
            {
                return bot.Name;
            }

            // Example: user "svc" on machine "PC01" gives "svc on PC01".
            return bot.UserName + " on " + bot.MachineName;
        }

        public string GetBotStatus(Bot bot)
        {
            _ = bot ?? throw new ArgumentNullException(nameof(bot));

            // The order sets precedence. An access request, a disabled bot, a needed upgrade and
            // an IP mismatch all win over connection state, so a disabled bot that is connected
            // still reports "Disabled".
            if (bot.AccessRequested)
            {
                return "Access requested";
            }
            else if (!bot.Enabled)
            {
                return "Disabled";
            }
            else if (bot.NeedsUpgrade)
            {
                return "Upgrade bot";
            }
            if (bot.IpMismatch)
            {
                return "Verify machine name";
            }

            bool isConnected = this.botConnectionLookupService.BotConnected(
                bot.UserName,
                bot.MachineName);
            if (isConnected)
            {
                if (bot.ResetRequired)
                {
                    return "Needs attention";
                }
                else
                {
                    // Consulted only for connected bots without a reset flag. Any processing
                    // status other than Ready or the four running states maps to "Unknown".
                    FoxCentral.Integration.Models.BotStatusUpdate botStatusUpdate = this.workTracker.GetInternalBotStatus(bot.Id);
                    if (botStatusUpdate.Status == BotProcessingStatus.Ready)
                    {
                        return "Ready";
                    }
                    else if (botStatusUpdate.Status == BotProcessingStatus.RunningBotflow ||
                             botStatusUpdate.Status == BotProcessingStatus.RunningBotflowCancelled ||
                             botStatusUpdate.Status == BotProcessingStatus.RunningInitMessages ||
                             botStatusUpdate.Status == BotProcessingStatus.RunningStartupCommands)
                    {
                        return "Running botflow";
                    }
                    else
                    {
                        return "Unknown";
                    }
                }
            }

            // An offline bot needs activity data. A missing BotActivity is reported as an
            // ArgumentNullException on the bot argument.
            if (bot.BotActivity == null)
            {
                throw new ArgumentNullException(nameof(bot));
            }

            return this.GetOfflineStatus(bot.BotActivity.LastSeen);
        }

        public string GetOfflineStatus(DateTimeOffset lastSeen)
        {
            DateTimeOffset now = DateTimeOffset.UtcNow;
            // A last-seen time equal to or after now throws, so the rounded-up minute count below
            // is at least 1.
            if (lastSeen >= now)
            {
                throw new ArgumentException("Last seen date time has to be in the past", nameof(lastSeen));
            }

            var diff = now - lastSeen;
            // Rounds up: 90 seconds offline gives 2 minutes, and 30 seconds gives 1 minute.
            int totalMinutes = (int)Math.Ceiling(diff.TotalMinutes);
            const int TotalMinutesInDay = 1440;
            if (totalMinutes < TotalMinutesInDay)
            {
                return $"Offline for {totalMinutes} minute{(totalMinutes > 1 ? "s" : "")}";
            }
            else if (totalMinutes == TotalMinutesInDay)
            {
                // Reached when the rounded minutes equal exactly 1440, that is, more than 1439 and
                // up to 1440 real minutes.
                return $"Offline for 1 day";
            }

            // Beyond one day the days round down: 47 hours gives "Offline for 1 day" and 49 hours
            // gives "Offline for 2 days".
            long totalDays = (long)Math.Floor(diff.TotalDays);
            return $"Offline for {totalDays} day{(totalDays > 1 ? "s" : "")}";
        }

        [ExcludeFromCodeCoverage]
        public async Task<bool> IsLocalMachineIp(IPAddress ipAddress)
        {
            // Loopback addresses count as local without a DNS lookup.
            if (IPAddress.IsLoopback(ipAddress))
            {
                return true;
            }

            // Compares against every address the local host name resolves to, so a bot connecting
            // over one of this server's own LAN addresses also counts as local.
            IPAddress[]? ipv4LocalMachineAddresses = await Dns.GetHostAddressesAsync(Dns.GetHostName());

            if (ipv4LocalMachineAddresses?.Any(x => x.Equals(ipAddress)) == true)
            {
                return true;
            }

            return false;
        }

        [ExcludeFromCodeCoverage]
        public async Task<bool> ValidateConnectionMachineName(string netBiosName, IPAddress remoteIp)
        {
            this.logger.LogInformation($"Validating machine name for newly connected bot with " +
                $"remote IP {remoteIp}");

            if (string.IsNullOrWhiteSpace(netBiosName))
            {
                var error = $"No machine name was passed for the connecting bot at ip {remoteIp}. Please verify your Cytemex RPA bot" +
                    " is configured correctly.";
                this.logger.LogCritical(error);
                throw new InvalidOperationException(error);
            }

            // The VPN exemption is checked before any DNS lookup, so exempt bots are accepted
            // without resolving their name.
            if (ShouldSkipBotMachineNameValidation(remoteIp))
            {
                this.logger.LogInformation("Skipping bot's machine name validation since the bot's IP matches the VPN IP address set in sharedServiceSettings.");
                return true;
            }

            // check if local ip and bypass if so
            var isLocalMachineIp = await this.IsLocalMachineIp(remoteIp);
            if (isLocalMachineIp)
            {
                this.logger.LogInformation($"Local/loopback IP detected, using current machine name {Environment.MachineName} as bot name.");
                return true;
            }

            try
            {
                // Success requires the remote IP to be among the addresses the claimed name
                // resolves to. A null or non-matching result is logged and returns false instead
                // of throwing.
                IPAddress[]? ipv4Addresses = await Dns.GetHostAddressesAsync(netBiosName);
                if (ipv4Addresses == null
                    || !ipv4Addresses.Any(x => x.Equals(remoteIp)))
                {
                    var error = new StringBuilder().Append("The detected remote Ip for the connecting bot (")
                        .Append(remoteIp).Append(") did not correspond with any of the ips retrieved from the DNS lookup for machine name ")
                        .Append(netBiosName).Append(". Please ensure your Cytemex RPA bot is configured correctly and a dns lookup for the")
                        .Append(" bot machine name from the RPA Central host server returns valid results.").ToString();
                    this.logger.LogCritical(error);
                    return false;
                }
            }
            catch (SocketException)
            {
                // A lookup that fails with a SocketException, such as for an unknown host, is
                // logged and turned into false. A missing name, by contrast, throws.
                var error = new StringBuilder().Append("Unable to correspond remote Ip (").Append(remoteIp).Append(") with the  machine name ")
                    .Append(netBiosName).Append(". Please ensure your Cytemex RPA bot is configured correctly and a dns lookup for the")
                    .Append(" bot machine name from the RPA Central host server returns valid results.").ToString();
                this.logger.LogCritical(error);
                return false;
            }

            this.logger.LogInformation($"Successfully validated machine {netBiosName} against IP {remoteIp}");

            return true;
        }

        public bool ShouldSkipBotMachineNameValidation(IPAddress botIpAddress)
        {
            // With no VPN entries configured, validation is never skipped.
            if (!this.vpnAddresses.Any() && !this.vpnIpRanges.Any())
            {
                this.logger.LogInformation("VPN IP addresses or ranges are not configured in sharedServiceSettings.xml. Bot's machine name validation should not be skipped.");
                return false;
            }

            foreach (var vpnIpAddress in this.vpnAddresses)
            {
                if (botIpAddress.Equals(vpnIpAddress))
                {
                    this.logger.LogInformation($"The bot's IP {botIpAddress} matches the VPN IP address {vpnIpAddress} configured in sharedServiceSettings.xml. Bot's machine name validation should be skipped.");
                    return true;
                }
            }

            foreach (var vpnIpRange in this.vpnIpRanges)
            {
                // Ranges are checked only after no single address matched.
                if (vpnIpRange.Contains(botIpAddress))
                {
                    this.logger.LogInformation($"The bot's IP {botIpAddress} falls into the IP range {vpnIpRange}. Bot's machine name validation should be skipped.");
                    return true;
                }
            }

            this.logger.LogInformation($"The bot's IP {botIpAddress} does not match the VPN IP addresses or ranges configured in sharedServiceSettings.xml. Bot's machine name validation should not be skipped.");
            return false;
        }

        private void PopulateVpns()
        {
            this.vpnAddresses = new List<IPAddress>();
            this.vpnIpRanges = new List<IPAddressRange>();

            if (string.IsNullOrWhiteSpace(this.botVpnSettings.IpAddress))
            {
                return;
            }

            var candidateIps = botVpnSettings.IpAddress.Split(';');
            foreach (var vpnIpAddress in candidateIps)
            {
                if (vpnIpAddress.Contains('-'))
                {
                    // IP range
                    try
                    {
                        var parsedVpnIpRange = IPAddressRange.Parse(vpnIpAddress);
                        this.vpnIpRanges.Add(parsedVpnIpRange);
                    }
                    catch (Exception)
                    {
                        // A malformed entry is logged and skipped, and the remaining entries still
                        // load.
                        this.logger.LogWarning("Bot VPN IP range is not in the correct format. The value is " + vpnIpAddress + ".");
                    }
                }
                else
                {
                    // single IP
                    try
                    {
                        // Only single addresses are trimmed before parsing. Range text is passed
                        // to IPAddressRange.Parse as written.
                        IPAddress parsedVpnIpAddress = IPAddress.Parse(vpnIpAddress.Trim());
                        this.vpnAddresses.Add(parsedVpnIpAddress);
                    }
                    catch (Exception)
                    {
                        this.logger.LogWarning("Bot VPN Ip Address is not in the correct format. The value is " + vpnIpAddress + ".");
                    }
                }
            }
        }
    }
}
