using System;
using System.Runtime.Versioning;
using System.ServiceProcess;

using Microsoft.Extensions.Hosting;

using Serilog;

namespace FoxCentral.ServiceHost.Extensions
{
    /// <summary>
    /// Extensions applied to IHost
    /// </summary>
    public static class HostExtensions
    {
        /// <summary>
        /// Tells this IHost that it will operate as part of a Windows service, and to load the Service that can serve/respond to SCM requests.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static void RunAsRpaService(this Func<IHost> host, LoggerConfiguration logConfiguration, string startupMessage = null)
        {
            // Validated here as well as in the constructor so a null argument fails before the
            // service object is created.
            host = host ?? throw new ArgumentNullException(nameof(host));
            logConfiguration = logConfiguration ?? throw new ArgumentNullException(nameof(logConfiguration));

            var service = new RpaWindowsService(host, logConfiguration, startupMessage);

            // Blocks until the service stops; it works only when the SCM has launched the process.
            ServiceBase.Run(service);
        }
    }
}
