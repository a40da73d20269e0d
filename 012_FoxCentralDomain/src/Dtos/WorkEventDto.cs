/*
 * Records one status change of a work item, with the id of the bot involved and the event time.
 */
namespace FoxCentral.Domain.Dtos
{
    public class WorkEventDto
    {
        public int Id { get; set; }

        public int BotId { get; set; }

        public int WorkItemId { get; set; }

        public WorkEventType Status { get; set; }

        public FoxEventDto FoxEvent { get; set; }
    }
}
