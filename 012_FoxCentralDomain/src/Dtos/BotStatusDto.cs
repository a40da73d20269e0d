/*
 * Reduces a bot to its id, one status event type, and its user and machine names.
 */
namespace FoxCentral.Domain.Dtos
{
    public class BotStatusDto
    {
        public int BotId { get; set; }
        public BotEventType BotStatus { get; set; }
        public string UserName { get; set; }
        public string MachineName { get; set; }
    }
}
