/*
 * Holds license figures for three bot roles (developer, attended and unattended), each with a
 * total, a used count and a site-license flag. Every field is nullable, so a value that was never
 * set stays null rather than becoming zero or false.
 */
namespace FoxCentral.Domain.Dtos
{
    public class BotRoleLicenseMetricsDto
    {
        public int? DeveloperBotTotalLic { get; set; }

        public int? DeveloperBotTotalLicUsed { get; set; }

        public bool? DeveloperBotSiteLic { get; set; }

        public int? AttendedBotTotalLic { get; set; }

        public int? AttendedBotTotalLicUsed { get; set; }

        public bool? AttendedBotSiteLic { get; set; }

        public int? UnattendedBotTotalLic { get; set; }

        public int? UnattendedBotTotalLicUsed { get; set; }

        public bool? UnattendedBotSiteLic { get; set; }
    }
}
