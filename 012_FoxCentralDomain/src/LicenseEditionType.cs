/*
 * Identifies license editions by explicit codes that are not contiguous and are grouped by range.
 */
namespace FoxCentral.Domain
{
    public enum LicenseEditionType
    {
        /// <summary>
        /// Zero is also the default value of an unset field.
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// Declared order differs from value order: DesktopEdition, at 33, is the lowest edition
        /// code.
        /// </summary>
        ConcurrentEdition = 34,
        DesktopEdition = 33,
        ProfessionalEdition1Website = 35,
        ProfessionalEdition3Websites = 37,
        ProfessionalEditionUnlimitedWebsites = 38,

        BusinessEdition = 75,
        EssentialsEdition = 76,

        TestCustomEdition = 200,
        TestCustomEdition2 = 201,
        TestPerProductKey = 202,

        EnterpriseEdition = 300,
        StandardEdition = 301,
        BotEdition = 302,

        BasicStarterPack = 1001,
        AdvancedStarterPack = 1002,
    }
}
