/*
 * Checks the licence once at start-up from the product key and licence API key providers, then
 * builds and runs the web host. The host uses Autofac as its container. It loads a shared XML
 * settings file in every environment and user secrets only in Development. It serves through
 * HttpSys or Kestrel with NTLM/Negotiate authentication. Startup runs when licensed, and
 * NoLicenseStartup otherwise.
 */
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web.Helpers;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Server.HttpSys;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Reflection;
using System.Runtime.Versioning;

namespace FoxCentral.Web
{
    [ExcludeFromCodeCoverage]
    public class Program
    {
        [SupportedOSPlatform("windows")]
        public static void Main(string[] args)
        {
            IProductKeyProvider productKeyProvider = new ProductKeyProvider();
            ILicenseAPIKeyProvider licenseAPIKeyProvider = new LicenseAPIKeyProvider();

            // The licence is decided once, before the host exists; a change takes effect only
            // after a restart.
            bool isLicensed = CredentialsCheckHelper.LicenseCheck(licenseAPIKeyProvider, productKeyProvider);
            
            CreateHostBuilder(args, isLicensed).Build().Run();
        }

        [SupportedOSPlatform("windows")]
        public static IHostBuilder CreateHostBuilder(string[] args, bool isLicensed)
        {
            return Host.CreateDefaultBuilder(args)
                .UseServiceProviderFactory(new Autofac.Extensions.DependencyInjection.AutofacServiceProviderFactory())

                .ConfigureWebHostDefaults(
                webBuilder =>
                {
                    webBuilder.ConfigureAppConfiguration(
                            (context, builder) =>
                            {
                                // The path is resolved from the current directory, not the app's
                                // base folder. The file is required and reloads when it changes;
                                // its name says Development, but it is loaded in every
                                // environment.
                                string xmlFile = Path.GetFullPath(Path.Combine(Directory.GetCurrentDirectory(), "..", "Shared", "sharedServiceSettings.Development.xml"));
                                builder.AddXmlFile(xmlFile, false, true);

                                // Returning here keeps user secrets out of every environment other
                                // than Development.
                                if (context.HostingEnvironment.EnvironmentName != Environments.Development)
                                {
                                    return;
                                }

                                Assembly startupAssembly = typeof(Program).Assembly;
                                builder.AddUserSecrets(startupAssembly, true);
                            })
                        .UseHttpSysOrKestrel(
                        options =>
                        {
                            options.Authentication.Schemes = AuthenticationSchemes.NTLM | AuthenticationSchemes.Negotiate;
                            // This reads ASPNETCORE_ENVIRONMENT directly rather than the hosting
                            // context, so anonymous access depends on that variable alone.
                            options.Authentication.AllowAnonymous = IsDevelopment();
                        });

                        // Exactly one startup class is registered: the full one when licensed,
                        // NoLicenseStartup otherwise.
                        if (isLicensed)
                        {
                            webBuilder.UseStartup<Startup>();
                            return;
                        }

                        webBuilder.UseStartup<NoLicenseStartup>();
                    });
        }

        private static bool IsDevelopment()
        {
            // string.Compare is case-sensitive, so "development" does not match. An unset variable
            // (null) compares as unequal and gives false.
            return string.Compare(Environment.GetEnvironmentVariable("ASPNETCORE_ENVIRONMENT"), Environments.Development) == 0;
        }
    }
}
