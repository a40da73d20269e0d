/*
 * Runs an ASP.NET Core host as a Windows service by starting and stopping it from the service
 * control manager's callbacks. A host is either passed in ready-made or built by a delegate when
 * the service starts. Start and stop are both timed, and each step is logged through a Serilog
 * logger built from the given configuration. If the host shuts down on its own, the service is
 * stopped too. A stop requested by Windows sets a flag so that stop is not requested a second
 * time.
 */
using Microsoft.Extensions.DependencyInjection;
using System;
using System.Diagnostics;
using Microsoft.Extensions.Hosting;
using System.ServiceProcess;
using Serilog;
using Serilog.Events;
using System.Runtime.Versioning;

namespace FoxCentral.ServiceHost
{
    /// <summary>
    /// A subclass of the ServiceBase class that represents the web service host.
    /// </summary>
    public class RpaWindowsService : ServiceBase
    {
        /// <summary>
        /// Set by the first constructor, or replaced in OnStart with the host built by hostFunc.
        /// </summary>
        private IHost host;
        private readonly string startupMessage;

        /// <summary>
        /// Becomes true once OnStop runs, so the ApplicationStopping callback does not call Stop()
        /// again during a stop that Windows started.
        /// </summary>
        private bool stopRequestedByWindows;
        /// <summary>
        /// Milliseconds (120 seconds) requested from the service control manager while the host
        /// starts; the startup log message states the same figure.
        /// </summary>
        private const int MaxStartupTimeDelay = 120000;
        readonly Stopwatch startTimer = new Stopwatch();
        readonly Stopwatch stopTimer = new Stopwatch();

        private readonly Func<IHost> hostFunc;
        private readonly ILogger logger;

        /// <summary>
        /// Initializes a new instance of the <see cref="RpaWindowsService"/> class.
        /// </summary>
        /// <param name="host">The web host to wrap.</param>
        /// <exception cref="System.ArgumentNullException">host</exception>
        [SupportedOSPlatform("windows")]
        public RpaWindowsService(IHost host, LoggerConfiguration logConfiguration)
        {
            // This constructor leaves hostFunc null, so OnStart starts the given host.
            this.host = host ?? throw new ArgumentNullException(nameof(host));
            logConfiguration = logConfiguration ?? throw new ArgumentNullException(nameof(logConfiguration));

            // Keeps ServiceBase from writing its own start and stop entries to the event log;
            // these events go through the Serilog logger instead.
            AutoLog = false;

            logger = logConfiguration.CreateLogger().ForContext<RpaWindowsService>();
        }

        [SupportedOSPlatform("windows")]
        public RpaWindowsService(Func<IHost> hostBuilder, LoggerConfiguration logConfiguration, string startupMessage = null)
        {
            // With this constructor, host stays null until OnStart invokes the delegate.
            this.hostFunc = hostBuilder ?? throw new ArgumentNullException(nameof(hostBuilder));
            logConfiguration = logConfiguration ?? throw new ArgumentNullException(nameof(logConfiguration));
            this.startupMessage = startupMessage;
            AutoLog = false;

            logger = logConfiguration.CreateLogger().ForContext<RpaWindowsService>();
        }

        private void Log(string message)
        {
            logger.Information(message);
        }

        [SupportedOSPlatform("windows")]
        internal void Start()
        {
            // Runs the normal start sequence with no arguments, without waiting for a callback
            // from the service control manager.
            OnStart(Array.Empty<string>());
        }

        /// <summary>
        /// Builds and starts the host when the service is started.
        /// </summary>
        /// <param name="args">The arguments.</param>
        [SupportedOSPlatform("windows")]
        protected override void OnStart(string[] args)
        {
            OnStarting(args);

            // When a builder delegate was given, a new host is built on every start; otherwise the
            // host from the first constructor is used.
            host = this.hostFunc?.Invoke() ?? host;

            host.StartAsync().GetAwaiter().GetResult();
            OnStarted();

            // If the host begins stopping for any reason other than OnStop, Stop() is called so
            // the service ends along with the host.
            host.Services.GetRequiredService<IHostApplicationLifetime>().ApplicationStopping.Register(() =>
            {
                if (!stopRequestedByWindows)
                {
                    Stop();
                }
            });
        }

        [SupportedOSPlatform("windows")]
        private void OnStarting(string[] args)
        {
            // Only the delegate constructor sets startupMessage, so the first constructor never
            // logs one.
            if (!string.IsNullOrWhiteSpace(startupMessage))
            {
                Log(startupMessage);
            }

            startTimer.Restart();
            try
            {
                RequestAdditionalTime(MaxStartupTimeDelay);
            }
            catch (InvalidOperationException)
            {
                // Not running under the service manager, so there is no pending start to extend.
            }
            Log("RPA Central Web Service Host is starting with args: " + (args.Length > 0 ? string.Join(' ', args) : "<none>") + Environment.NewLine + "120 seconds of additional startup time requested.");
        }

        private void OnStarted()
        {
            Log($"RPA Central Service Host has started. {startTimer.ElapsedMilliseconds}ms");
        }

        protected override void OnStop()
        {
            this.stopRequestedByWindows = true;

            OnStopping();
            try
            {
                // Failures while stopping are logged and not rethrown, so the finally block still
                // disposes the host and records the stop time.
                host.StopAsync().GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Log("RPA Central Service Host encountered an error when stopping. " + $"Error: {ex.Message}.");
            }
            finally
            {
                host.Dispose();
                OnStopped();
            }
        }

        private void OnStopping()
        {
            stopTimer.Restart();
            Log("RPA Central Service Host is stopping.");
        }

        private void OnStopped()
        {
            Log($"RPA Central Service Host has stopped. {stopTimer.ElapsedMilliseconds}ms");
        }
    }
}
