/*
 * Pairs one work event and one status event with the user and machine names of a bot.
 */
namespace FoxCentral.Domain.Dtos
{
    public class BotAggregateStatusDto
    {
        public BotWorkEventDto BotWorkEvent { get; set; }

        public BotFoxEventDto BotStatusEvent { get; set; }

        public string UserName { get; set; }

        public string MachineName { get; set; }
    }
}
