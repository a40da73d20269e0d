/*
 * Finds failed job instances whose callbacks should be retried, and retries one of them, noting
 * whether a user started the retry.
 */
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Coordinators;

public interface INwcRetryCoordinator
{
    Task<IList<FailedRetryInstanceDto>> GetFailedJobInstanceDtosToRetry();
    Task RetryFailedJobInstanceDto(FailedRetryInstanceDto instanceToRetry, bool manualTrigger);
}
