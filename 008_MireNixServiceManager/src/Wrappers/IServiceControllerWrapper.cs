using System.ServiceProcess;

namespace MireNix.ServiceManager.Wrappers;

/// <summary>
/// The members of <see cref="ServiceController"/> the service manager uses.
/// </summary>
public interface IServiceControllerWrapper
{
    ServiceControllerStatus Status { get; }

    bool CanStop { get; }

    void Refresh();

    void Start(string[] args);

    void Stop();

    void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout);
}
