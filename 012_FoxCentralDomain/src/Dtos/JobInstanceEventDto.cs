/*
 * Records one status change of a job instance, with the shared event time and message.
 */
namespace FoxCentral.Domain.Dtos
{
    public class JobInstanceEventDto
    {
        public int Id { get; set; }
        public int JobInstanceId { get; set; }
        public JobInstanceEventType Status { get; set; }

        public FoxEventDto FoxEvent { get; set; }
    }
}
