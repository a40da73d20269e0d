/*
 * Converts a domain bot into the bot DTO. Its status comes from the injected bot helper rather
 * than from a stored field.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Helpers;
using System;

namespace FoxCentral.Web.Mappers
{
    public class BotToRpaBotDtoMapper : IMapper<Bot, RpaBotDto>
    {
        private readonly IBotHelper botHelper;

        public BotToRpaBotDtoMapper(IBotHelper botHelper)
        {
            this.botHelper = botHelper ?? throw new ArgumentNullException(nameof(botHelper));
        }

        public RpaBotDto Map(Bot source)
        {
            // Rejects a null bot before any property is read.
            source = source ?? throw new ArgumentNullException(nameof(source));
            // Status is computed at mapping time, so two mappings of the same bot can differ if
            // its state changes in between. DateAdded is converted to UTC before it leaves the
            // mapper.
            return new RpaBotDto
            {
                Id = source.Id,
                Name = source.Name,
                UserName = source.UserName,
                MachineName = source.MachineName,
                Status = this.botHelper.GetBotStatus(source),
                Version = source.Version,
                AddedBy = source.AddedBy,
                DateAdded = source.DateAdded.ToUniversalTime(),
                BotRole = source.BotRole
            };
        }
    }
}
