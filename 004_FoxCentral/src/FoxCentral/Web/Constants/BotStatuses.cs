/*
 * Text for each bot status shown to users.
 */
namespace FoxCentral.Web.Constants
{
    public class BotStatuses
    {
        public const string AccessRequested = "Access requested";
        public const string Disabled = nameof(Disabled);
        public const string RunningBotflow = "Running botflow";
        public const string Unavailable = nameof(Unavailable);
        public const string NeedsAttention = "Needs attention";
        public const string Ready = nameof(Ready);
        /// <summary>
        /// Several values differ from their member names; for example, NeedsUpgrade is "Upgrade
        /// bot" and IpMismatch is "Verify machine name".
        /// </summary>
        public const string NeedsUpgrade = "Upgrade bot";
        public const string Unknown = "Unknown";
        public const string IpMismatch = "Verify machine name";
    }
}
