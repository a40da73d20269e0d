/*
 * Records one status change of a job instance, linking the instance by both id and reference and
 * requiring a FoxEvent.
 */
namespace FoxCentral.Domain
{
    using System.ComponentModel.DataAnnotations;

    public class JobInstanceEvent
    {
        public int Id { get; set; }
        public int JobInstanceId { get; set; }
        public JobInstance JobInstance { get; set; }
        public JobInstanceEventType Status { get; set; }

        [Required]
        public FoxEvent FoxEvent { get; set; }
    }
}
