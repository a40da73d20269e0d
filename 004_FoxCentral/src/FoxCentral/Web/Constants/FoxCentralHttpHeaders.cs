/*
 * Names of the custom HTTP headers that carry a bot's machine name, version and name.
 */
namespace FoxCentral.Web.Constants
{
    public class FoxCentralHttpHeaders
    {
        public const string MachineName = "Cytemex-FoxCentral-MachineName";
        public const string BotVersion = "Cytemex-FoxCentral-BotVersion";
        public const string BotName = "Cytemex-FoxCentral-BotName";
    }
}
