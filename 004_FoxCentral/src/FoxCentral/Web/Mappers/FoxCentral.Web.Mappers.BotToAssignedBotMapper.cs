/*
 * Copies a single bot's user, machine, Enabled and ResetRequired values into an assigned-bot view
 * model tagged as a single bot. AssignedBotToStatusDisplayMapper reads exactly those two flags.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using static FoxCentral.Web.Constants.BotMachines;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class BotToAssignedBotMapper : IMapper<Bot, AssignedBotViewModel>
    {
        /// <summary>
        /// No null check is made, so a null bot fails on the first property read.
        /// </summary>
        public AssignedBotViewModel Map(Bot inputDto)
        {
            return new AssignedBotViewModel
            {
                UserName = inputDto.UserName,
                Enabled = inputDto.Enabled,
                BotType = BotType.SingleBot,
                MachineName = inputDto.MachineName,
                ResetRequired = inputDto.ResetRequired
            };
        }
    }
}
