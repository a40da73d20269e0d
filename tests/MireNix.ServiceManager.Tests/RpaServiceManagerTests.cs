/*
 * Checks that RpaServiceManager reports a stop that throws as a failed result carrying the
 * exception's message. The service wrapper used here reports the service as running and able to
 * stop, but throws on Stop.
 */
using System.ServiceProcess;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using MireNix.ServiceManager.Configuration;
using MireNix.ServiceManager.Managers;
using MireNix.ServiceManager.Wrappers;
using Xunit;

namespace MireNix.ServiceManager.Tests;

public class RpaServiceManagerTests
{
    [Fact]
    public void AStopThatIsRefused_IsAFailedResult()
    {
        // Configuration comes from appsettings.json in the test output folder. That file must
        // exist because it is not marked optional.
        var config = new ServiceManagerConfigurationProvider(new ConfigurationBuilder().AddJsonFile("appsettings.json", false, false).Build());

        var result = new RpaServiceManager(new RefusesStop(), config, NullLoggerFactory.Instance).TryStopService();

        // Success is false, and the message is exactly the one thrown by Stop.
        Assert.Equal((false, "Access is denied."), (result.Success, result.Message));
    }

    /// <summary>A running service whose stop request fails, as when access is denied.</summary>
    private sealed class RefusesStop : IServiceControllerWrapper
    {
        public ServiceControllerStatus Status => ServiceControllerStatus.Running;
        public bool CanStop => true;
        public void Refresh() { }
        public void Start(string[] args) { }
        public void Stop() => throw new InvalidOperationException("Access is denied.");
        /// <summary>
        /// Waiting returns at once, so the timeout is never reached.
        /// </summary>
        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout) { }
    }
}
