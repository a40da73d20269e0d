/*
 * Constants for identifying machine-level bots and an "any active" label, plus a bot-type enum.
 */
namespace FoxCentral.Web.Constants
{
    public class BotMachines
    {
        public const string MachineBotUniqueIdentifier = "f9697b91-f4a6-4dbb-a4cd-d274aad7a9fe";
        public const string AllBots = "Any active";

        /// <summary>
        /// Separates a whole machine from a single bot.
        /// </summary>
        public enum BotType
        {
            BotMachine,
            SingleBot,
            
        }
    }
}
