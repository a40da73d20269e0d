/*
 * Maps a domain bot's Enabled and ResetRequired flags to the same CSS class and label pairs that
 * the assigned-bot status mapper produces.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class BotToStatusDisplayMapper : IMapper<Bot, StatusDisplayViewModel>
    {
        public StatusDisplayViewModel Map(Bot inputDto)
        {
            // Disabled takes precedence over reset-required, matching the assigned-bot status
            // mapper.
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
