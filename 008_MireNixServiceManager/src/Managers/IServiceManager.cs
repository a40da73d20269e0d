using FoxCentral.Infrastructure.Models;

namespace MireNix.ServiceManager.Managers;

/// <summary>
/// Starts and stops the configured service, reporting the outcome as a result object.
/// </summary>
public interface IServiceManager
{
    ServiceStartResultDto TryStartService();

    ServiceStartResultDto TryStopService();
}
