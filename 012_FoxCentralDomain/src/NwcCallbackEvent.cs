/*
 * Records one callback attempt for a job instance: its required FoxEvent, a success flag, the
 * response status code and reason as strings, the attempt number, and whether a user started it.
 */
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Domain
{
    public class NwcCallbackEvent
    {
        public int Id { get; set; }

        [Required]
        public FoxEvent FoxEvent { get; set; }

        public bool WasSuccessful { get; set; }

        public string ResponseReasonMessage { get; set; }

        public string ResponseStatusCode { get; set; }

        public int JobInstanceId { get; set; }

        public JobInstance JobInstance { get; set; }

        public int AttemptNumber { get; set; }

        public bool UserInitiated { get; set; }
    }
}
