/*
 * Forwards to System.ServiceProcess.ServiceController for the service named in the service manager
 * configuration, exposing status, stoppability, refresh, start, stop and status waiting through
 * IServiceControllerWrapper, which RpaServiceManager uses.
 */
using System.ServiceProcess;
using System.Runtime.Versioning;
using MireNix.ServiceManager.Configuration;
using Microsoft.Extensions.Configuration;

namespace MireNix.ServiceManager.Wrappers;

public class ServiceControllerWrapper : IServiceControllerWrapper
{
#pragma warning disable CS8618
    public ServiceController BaseServiceController { get; }
#pragma warning restore CS8618

    [SupportedOSPlatform("windows")]
    public ServiceControllerStatus Status => this.BaseServiceController.Status;

    [SupportedOSPlatform("windows")]
    public bool CanStop => this.BaseServiceController.CanStop;

    [SupportedOSPlatform("windows")]
    public ServiceControllerWrapper(IServiceManagerConfigurationProvider configProvider)
    {
        // The controller is bound to a single service name at construction; the name is read from
        // configuration once and does not change for this instance.
        this.BaseServiceController = new ServiceController(configProvider.GetServiceManageConfiguration().ServiceName);
    }

    [SupportedOSPlatform("windows")]
    public void Refresh()
    {
        this.BaseServiceController.Refresh();
    }

    [SupportedOSPlatform("windows")]
    public void Start(string[] args)
    {
        this.BaseServiceController.Start(args);
    }

    [SupportedOSPlatform("windows")]
    public void Stop()
    {
        this.BaseServiceController.Stop();
    }

    [SupportedOSPlatform("windows")]
    public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
    {
        // Blocks until the service reaches the desired status or the timeout passes, in which case
        // ServiceController throws.
        this.BaseServiceController.WaitForStatus(desiredStatus, timeout);
    }
}
