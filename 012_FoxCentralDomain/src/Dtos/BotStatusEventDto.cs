/*
 * Bot identity by id, user name and machine name, with one flat status event.
 */
namespace FoxCentral.Domain.Dtos
{
    public class BotStatusEventDto
    {
        public int BotId { get; set; }

        public BotFoxEventDto FoxEvent { get; set; }

        public string UserName { get; set; }

        public string MachineName { get; set; }
    }
}
