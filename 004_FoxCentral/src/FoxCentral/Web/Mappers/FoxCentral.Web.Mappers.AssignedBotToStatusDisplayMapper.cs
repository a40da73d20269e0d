/*
 * Maps an assigned bot's Enabled and ResetRequired flags to a CSS text class and a status label
 * for display.
 */
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class AssignedBotToStatusDisplayMapper : IMapper<AssignedBotViewModel, StatusDisplayViewModel>
    {
        public StatusDisplayViewModel Map(AssignedBotViewModel inputDto)
        {
            // Disabled is checked first, so a disabled bot that also needs a reset shows only as
            // Disabled.
            if (!inputDto.Enabled)
            {
                return new StatusDisplayViewModel("text-warning", "Disabled");
            }

            if (inputDto.ResetRequired)
            {
                return new StatusDisplayViewModel("text-danger", "Error encountered - reset required");
            }

            return new StatusDisplayViewModel("text-none", "Ok");
        }
    }
}
