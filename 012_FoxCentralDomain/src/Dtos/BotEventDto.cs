/*
 * Links one bot event to a bot and a job instance by id, with its status type and the shared event
 * record holding time and message.
 */
namespace FoxCentral.Domain.Dtos
{
    public class BotEventDto
    {
        public int Id { get; set; }
        public int BotId { get; set; }
        public int JobInstanceId { get; set; }

        public BotEventType Status { get; set; }

        public FoxEventDto FoxEvent { get; set; }
    }
}
