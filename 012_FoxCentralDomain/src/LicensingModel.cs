/*
 * Lists licensing models 0 to 6; Site and PayGo both equal BotRole, value 4.
 */
namespace FoxCentral.Domain
{
    public enum LicensingModel
    {
        Unknown,
        Concurrent,
        NamedUser,
        Botflow,
        BotRole,
        Task,
        Consumption,
        Site = BotRole,
        PayGo = BotRole,
        DurableRobot = Task,
        LegacySingleTenant = Consumption,
    }
}
