/*
 * Starts and stops the configured Windows service through IServiceControllerWrapper and reports
 * the outcome as a ServiceStartResultDto instead of throwing. Each call refreshes the controller,
 * checks the current state, issues the command, and waits up to the configured timeout for the
 * target status.
 */
using FoxCentral.Infrastructure.Models;
using MireNix.ServiceManager.Configuration;
using MireNix.ServiceManager.Wrappers;
using Microsoft.Extensions.Logging;
using System.ServiceProcess;

namespace MireNix.ServiceManager.Managers;

public class RpaServiceManager : IServiceManager
{
    private readonly IServiceControllerWrapper service;
    private readonly ServiceManagerConfiguration config;
    private readonly ILogger<RpaServiceManager> logger;

    public RpaServiceManager(IServiceControllerWrapper service,
        IServiceManagerConfigurationProvider configProvider,
        ILoggerFactory loggerFactory)
    {
        this.service = service;
        // The configuration is read once here, so later changes to the timeout or service name are
        // not seen by this instance.
        this.config = configProvider.GetServiceManageConfiguration();
        this.logger = loggerFactory.CreateLogger<RpaServiceManager>();
    }

    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public ServiceStartResultDto TryStartService()
    {
        // Refresh makes the status check use the service's current state rather than values held
        // from an earlier query.
        service.Refresh();

        if (service.Status == ServiceControllerStatus.Running)
        {
            return new ServiceStartResultDto(success: false, "Service is already running.");
        }

        // A ServiceTimeoutMilliseconds of 30000 gives a 30-second wait for Running.
        TimeSpan timeout = TimeSpan.FromMilliseconds(config.ServiceTimeoutMilliseconds);

        try
        {
            service.Start(Array.Empty<string>());
            service.WaitForStatus(ServiceControllerStatus.Running, timeout);
        }
        catch (Exception ex)
        {
            // Any failure from Start or WaitForStatus, including the wait running out, becomes a
            // failed result that carries the exception message.
            logger.LogError($"Failed to start RPA Central: {ex.Message}");
            return new ServiceStartResultDto(success: false, ex.Message);
        }

        return new ServiceStartResultDto(success: true, $"Success: {config.ServiceName} started.");
    }

    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public ServiceStartResultDto TryStopService()
    {
        service.Refresh();

        // A service that cannot be stopped right now gets a failed result, and Stop is not called.
        if (!service.CanStop)
        {
            return new ServiceStartResultDto(success: false, "Service is not in a stoppable state");
        }

        var timeout = TimeSpan.FromMilliseconds(config.ServiceTimeoutMilliseconds);

        try
        {
            service.Stop();
            service.WaitForStatus(ServiceControllerStatus.Stopped, timeout);
        }
        catch (Exception ex)
        {
            logger.LogCritical("There was an issue stopping the service: " + ex.Message + " " + ex.StackTrace, ex);
            return new ServiceStartResultDto(success: false, ex.Message);
        }

        return new ServiceStartResultDto(success: true, "Success");
    }
}
