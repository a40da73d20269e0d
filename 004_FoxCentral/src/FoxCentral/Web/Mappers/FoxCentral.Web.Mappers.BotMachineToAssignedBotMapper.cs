/*
 * Presents a whole bot machine as an assigned bot of machine type, with the fixed user name "Any
 * active" in place of a specific bot account.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using static FoxCentral.Web.Constants.BotMachines;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class BotMachineToAssignedBotMapper : IMapper<BotMachine, AssignedBotViewModel>
    {
        public AssignedBotViewModel Map(BotMachine inputDto)
        {
            // Enabled and ResetRequired are not set here and keep the view model's defaults.
            return new AssignedBotViewModel
            {
                UserName = "Any active",
                BotType = BotType.BotMachine,
                MachineName = inputDto.MachineName
            };
        }
    }
}
