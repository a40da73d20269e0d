/*
 * Declares two overload pairs that build and send finish reports, one keyed by job instance id and
 * one by a failed retry record. Each pair adds a variant that also takes output variables, and
 * only the failed-attempt pair returns the callback event.
 */
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain;

namespace FoxCentral.Web.Services
{
    public interface INwcResponseService
    {
        Task BuildAndSendInitialInstanceFinishReport(int jobInstanceId);

        Task BuildAndSendInitialInstanceFinishReport(int jobInstanceId, IList<OutputVariable> outputVariables);

        Task<NwcCallbackEvent> BuildAndSendFinishReportFromFailedAttempt(FailedRetryInstanceDto failedReportDto);

        Task<NwcCallbackEvent> BuildAndSendFinishReportFromFailedAttempt(FailedRetryInstanceDto failedReportDto, IList<OutputVariable> outputVariables);
    }
}
