using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Web;
using FoxCentral.Web.Helpers;
using RpaCentral.ServiceHost;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Server.HttpSys;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Serilog;
using Serilog.AspNetCore;
using System.Reflection;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Microsoft.Extensions.Hosting;
using Autofac.Extensions.DependencyInjection;
using System.Runtime.Versioning;
using FoxCentral.ServiceHost.Extensions;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Providers;

namespace RpaCentral.ServiceHost
{
    public class Program
    {
        /// <summary>
        /// Set in Main before any host is built. The server options lambda in CreateHostBuilder
        /// reads it when the host is built.
        /// </summary>
        private static IConfiguration config;
        [SupportedOSPlatform("windows")]
        public static void Main(string[] args)
        {
            try
            {
                // For example, running with a debugger attached or with "--console" selects
                // console mode. Otherwise the process runs as a service.
                var isService = !(Debugger.IsAttached || args.Contains("--console"));

                // For windows services, we must launch from the installation path and not the C\.. so set the current path to the releative path where our startup dll is
                if (isService)
                {
                    // The settings files and the startup log file below use relative paths, so
                    // they are resolved against this directory.
                    var pathToExe = Process.GetCurrentProcess().MainModule.FileName;
                    var pathToContentRoot = Path.GetDirectoryName(pathToExe);
                    Directory.SetCurrentDirectory(pathToContentRoot);
                }

                var environment = Environment.GetEnvironmentVariable("ASPNETCORE_ENVIRONMENT");
                // Sources added later override earlier ones. The base JSON and XML files are
                // required, while the environment-specific files are optional. All four reload
                // when they change. If ASPNETCORE_ENVIRONMENT is unset, the name becomes
                // "servicessettings..json", which is optional and so is skipped.
                config = new ConfigurationBuilder()
                     .AddJsonFile("servicessettings.json", false, true)
                     .AddJsonFile("servicessettings." + environment + ".json", true, true)
                     .AddXmlFile("sharedServiceSettings.xml", false, true)
                     .AddXmlFile($"sharedServiceSettings.{environment}.xml", true, true)
                     .Build();

                // The value is null when the key is missing; the getter then reports "Unknown".
                SerilogHooks.BuildVersion = config.GetSection("BuildSettings:BuildVersion").Value;

                // Removes the mode switch so it is not passed to the host's command-line
                // configuration.
                var pureArgs = args.Where(arg => arg != "--console").ToArray();

                Func<IHost> getIHostDelegate = null;
                var licenseCheckText = string.Empty;

                IProductKeyProvider productKeyProvider = new ProductKeyProvider();
                ILicenseAPIKeyProvider licenseKeyProvider = new LicenseAPIKeyProvider();
                SerilogHooks.LicenseKey = productKeyProvider!.GetProductKey();
                try
                {
                    SerilogHooks.RPACentralPath = Assembly.GetExecutingAssembly().Location;
                }
                catch (Exception)
                {
                    // if this fails no biggie
                }
                
                // The result selects both the startup class and the message that is logged when
                // the service starts.
                var isLicensed = CredentialsCheckHelper.LicenseCheck(licenseKeyProvider!, productKeyProvider!);
                var host = CreateHostBuilder(pureArgs, isService, isLicensed);
                if (isLicensed)
                {
                    licenseCheckText = "Successfully detected license credentials, starting RPA Central in licensed mode";
                }
                else
                {
                    licenseCheckText = "No license credentials detected, starting RPA Central in unlicensed mode";
                }

                // Building is deferred. In service mode the host is built inside OnStart, not
                // here.
                getIHostDelegate = () => host.Build();

                if (isService)
                {
                    // The license message becomes the service's startup message. The service
                    // logger reads its settings from the same configuration built above.
                    getIHostDelegate.RunAsRpaService(new LoggerConfiguration().ReadFrom.Configuration(config), licenseCheckText);
                }
                else
                {
                    // Run blocks until the host shuts down.
                    getIHostDelegate.Invoke().Run();
                }
            }
            catch (Exception ex)
            {
                // Relative path, so in service mode the file lands in the install directory. Each
                // failed start overwrites the previous file, and the exception is then rethrown
                // with its original stack.
                using (var outputFile = new StreamWriter("RPACentralStartupLogs.txt"))
                {
                    outputFile.WriteLine($"{DateTime.Now} Message:");
                    outputFile.WriteLine(ex.ToString());
                }
                throw;
            }
        }

        [SupportedOSPlatform("windows")]
        public static IHostBuilder CreateHostBuilder(string[] args, bool isService, bool isLicensed)
        {
            var environment = Environment.GetEnvironmentVariable("ASPNETCORE_ENVIRONMENT");
            return Host.CreateDefaultBuilder(args)
                .UseServiceProviderFactory(new AutofacServiceProviderFactory())
                .ConfigureWebHostDefaults(webBuilder =>
                {
                    webBuilder.UseHttpSysOrKestrel(options =>
                    {
                        // Clients must authenticate with NTLM or Negotiate; anonymous requests are
                        // not allowed.
                        options.Authentication.Schemes = AuthenticationSchemes.NTLM | AuthenticationSchemes.Negotiate;
                        options.Authentication.AllowAnonymous = false;

                        var serverLimits = config.GetSection("WebServerOptions").Get<WebServerOptions>();
                        options.MaxConnections = serverLimits.MaxConnections;
                        options.MaxRequestBodySize = serverLimits.MaxRequestBodySize;

                        var startupConfig = config.GetSection("RpaStartupConfiguration").Get<RpaStartupConfiguration>();
                        options.UrlPrefixes.Add(startupConfig.ServiceUrl.StartsWith("https://") ? $"{startupConfig.ServiceUrl}:{startupConfig.ServicePort}" : $"https://{startupConfig.ServiceUrl}:{startupConfig.ServicePort}");
                    })
                    .ConfigureAppConfiguration(builder => builder
                     .AddJsonFile("servicessettings.json", false, true)
                     .AddJsonFile("servicessettings." + environment + ".json", true, true)
                     .AddXmlFile("sharedServiceSettings.xml", false, true)
                     .AddXmlFile($"sharedServiceSettings.{environment}.xml", true, true)
                    )
                    .UseSerilog((ctx, cfg) => cfg.ReadFrom.Configuration(ctx.Configuration), writeToProviders: true)
                    .ConfigureLogging(logging => logging.ClearProviders());

                    // Licensed runs use Startup. Otherwise NoLicenseStartup configures the app.
                    if (isLicensed)
                    {
                        webBuilder.UseStartup<Startup>();
                    }
                    else
                    {
                        webBuilder.UseStartup<NoLicenseStartup>();
                    }

                });
        }
    }

    /// <summary>
    /// Static values filled in by Main. Each getter returns "Unknown" when its value is null, empty
    /// or whitespace.
    /// </summary>
    public class SerilogHooks
    {
        private static string _buildVersion;
        public static string BuildVersion
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_buildVersion))
                {
                    return _buildVersion;
                }
                else
                {
                    return "Unknown";
                }
            }
            set
            {
                _buildVersion = value;
            }
        }

        private static string _licenseKey;
        public static string LicenseKey
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_licenseKey))
                {
                    return _licenseKey;
                }
                else
                {
                    return "Unknown";
                }
            }
            set
            {
                _licenseKey = value;
            }
        }

        private static string _rpaCentralPath;
        public static string RPACentralPath
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_rpaCentralPath))
                {
                    return _rpaCentralPath;
                }
                else
                {
                    return "Unknown";
                }
            }
            set
            {
                _rpaCentralPath = value;
            }
        }

        /// <summary>
        /// Each read builds a new HeaderWriter from the current values, so the header shows
        /// whatever Main has set by the time it is read.
        /// </summary>
        public static Serilog.Sinks.File.Header.HeaderWriter FileHeaderWriter
        {
            get
            {
                return new Serilog.Sinks.File.Header.HeaderWriter($"RPAC Build Version {BuildVersion} \r\nRPAC License Key {LicenseKey} \r\nRPAC exe path {RPACentralPath}", false);
            }
        }
    }

    /// <summary>
    /// Bound from the "WebServerOptions" section. Both limits are nullable and are copied as they
    /// are into the server options.
    /// </summary>
    public class WebServerOptions
    {
        public long? MaxRequestBodySize { get; set; }
        public long? MaxConnections { get; set; }
    }
}
