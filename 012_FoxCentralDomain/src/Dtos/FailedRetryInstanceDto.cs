/*
 * Extends the base job instance with retry data: the latest callback event and job instance event,
 * the callback URL, the correlation id and a parallel flag.
 */
namespace FoxCentral.Domain.Dtos
{
    public class FailedRetryInstanceDto : JobInstanceChildDto
    {
        public NwcCallbackEventDto MostRecentCallbackEvent { get; set; }

        public string NwcCallbackUrl { get; set; }

        public string NwcCorrelationId { get; set; }

        public bool IsParallel { get; set; }

        public JobInstanceEventDto MostRecentJobInstanceEvent { get; set; }
    }
}
