/*
 * Records one callback attempt for a job instance: its attempt number, whether it succeeded,
 * whether a user started it, and its event time.
 */
namespace FoxCentral.Domain.Dtos
{
    public class NwcCallbackEventDto
    {
        public int Id { get; set; }

        public FoxEventDto FoxEvent { get; set; }

        public bool WasSuccessful { get; set; }

        public int JobInstanceId { get; set; }

        public int AttemptNumber { get; set; }

        public bool UserInitiated { get; set; }
    }
}
