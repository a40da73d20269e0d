/*
 * Holds counts of production and development bots, both actual and licensed, as filled in by
 * BotService.GetBotRoleLicenseMetrics.
 */
namespace FoxCentral.Domain.Dtos;

public class BotRoleLicenseMetricsDto
{
    public int ProductionBots { get; set; }
    public int DevelopmentBots { get; set; }
    public int LicensedProductionBots { get; set; }
    public int LicensedDevelopmentBots { get; set; }
}
