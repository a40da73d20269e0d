/*
 * Describes a bot by id, user name and machine name, together with a sequence of its bot events.
 */
using System.Collections.Generic;

namespace FoxCentral.Domain.Dtos
{
    public class BotDto
    {
        public int Id { get; set; }
        public string UserName { get; set; }
        public string MachineName { get; set; }
        public IEnumerable<BotEventDto> BotEvents { get; set; }
    }
}
