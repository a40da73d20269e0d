/*
 * Contract for posting a job instance's outcome to a callback URI, either its output variables or
 * a failure message, tagged with a correlation id.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Models;

namespace FoxCentral.Infrastructure.Clients;

public interface INwcClient
{
    Task<NwcCallbackEvent> PostCompletedJobInstanceResult(string callbackUri, string correlationId,
        IEnumerable<CVariable> outputVariables);

    Task<NwcCallbackEvent> PostFailedJobInstanceResult(string callbackUri, string correlationId,
        NwcFailureMessage jobInstanceError);
}
