/*
 * Carries one settable bot version string; nothing here parses or checks it.
 */
namespace FoxCentral.Infrastructure.Configuration
{
    public class BotMinimumCompatibleVersion
    {
        public string BotVersion { get; set; }
    }
}
