/*
 * Groups license edition codes, entitlement labels, count suffixes and a cache lifetime as
 * compile-time constants.
 */
namespace FoxCentral.Infrastructure.Constants
{
    public class LicenseConstants
    {
        public const int BotEdition = 302;

        public const string BotEntitlement = "Bot entitlement";

        public const string BotflowEntitlement = "Botflow entitlement";

        /// <summary>
        /// Each suffix starts with a space so it can follow a number directly, as 3 followed by
        /// this reads "3 enabled bots".
        /// </summary>
        public const string BotCountPlural = " enabled bots";

        public const string BotflowCountPlural = " published botflows";

        public const string BotCountSingular = " enabled bot";

        public const string BotflowCountSingular = " published botflow";

        public const int StandardEdition = 301;

        public const int EnterpriseEdition = 300;

        public const int LicenseCacheMaxInSeconds = 24 * 60 * 60; // 1 day
    }
}
