/*
 * Describes a bot with a single event instead of a list, plus whether the bot is enabled.
 */
namespace FoxCentral.Domain.Dtos
{
    public class BotSingleEventDto
    {
        public int Id { get; set; }
        public string UserName { get; set; }
        public string MachineName { get; set; }
        public BotEventDto BotEvent { get; set; }
        public bool Enabled { get; set; }
    }
}
