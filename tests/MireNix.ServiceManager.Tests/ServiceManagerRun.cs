/*
 * Sets up one temporary root shared by all service manager tests, and each instance resets the
 * files in it that hold the service state, registry, HTTP bindings and settings XML. The static
 * constructor points the environment variables and PATH at that root and a command folder, creates
 * and trusts a self-signed loopback certificate, and removes both when the process exits.
 * StepManager builds the program's container with the given arguments, and StartPingTarget serves
 * an HTTPS ping with that certificate on a port from FreePort. Every instance writes the same
 * files under the one root, so a new instance resets the state the previous one left.
 */
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Autofac;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using MireNix.ServiceManager.Managers;

namespace MireNix.ServiceManager.Tests;

/// <summary>
/// One run folder with the stand-ins' stores (service, registry, netsh), a copy of RPA Central's
/// sharedServiceSettings.xml, and the step manager built as the program builds it.
/// </summary>
public sealed class ServiceManagerRun
{
    /// <summary>
    /// This thumbprint is written into the initial settings and bindings and is passed as
    /// --oldthumbprint.
    /// </summary>
    public const string OldThumbprint = "AAAA1111";
    private const string TargetSubject = "CN=MireNix.ServiceManager.Tests ping target";
    /// <summary>
    /// This is the registry key under which the tests read the port and thumbprint values.
    /// </summary>
    public const string RegistryKey = @"Software\WOW6432Node\MireNix\RPA Central";

    static ServiceManagerRun()
    {
        // There is one root for the whole test process. All three variables point at it, so the
        // service, registry and netsh files sit side by side.
        Root = Directory.CreateTempSubdirectory("servicemanager-tests").FullName;
        Environment.SetEnvironmentVariable("RPA_SERVICES_DIR", Root);
        Environment.SetEnvironmentVariable("RPA_REGISTRY_DIR", Root);
        Environment.SetEnvironmentVariable("RPA_NETSH_DIR", Root);
        // Walks up from the test binaries until it finds a folder holding stubs/WindowsCommands.
        // That folder is then put at the front of PATH with a colon separator, so its commands are
        // found first.
        var repo = AppContext.BaseDirectory;
        while (!Directory.Exists(Path.Combine(repo, "stubs", "WindowsCommands"))) repo = Path.GetDirectoryName(repo)!;
        Environment.SetEnvironmentVariable("PATH", Path.Combine(repo, "stubs", "WindowsCommands") + ":" + Environment.GetEnvironmentVariable("PATH"));

        // The verify step trusts the system's and the user's roots only: the ping target's certificate is
        // made one of the user's for the run.
        using var key = RSA.Create(2048);
        var request = new CertificateRequest(TargetSubject, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var names = new SubjectAlternativeNameBuilder();
        names.AddIpAddress(IPAddress.Loopback);
        request.CertificateExtensions.Add(names.Build());
        request.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
        // The certificate is valid from yesterday to tomorrow, so small clock differences around
        // now do not matter.
        Certificate = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(1));
        using var store = new X509Store(StoreName.Root, StoreLocation.CurrentUser);
        store.Open(OpenFlags.ReadWrite);
        // One left by a run that was killed would hide this one (same subject, other key).
        store.RemoveRange(store.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, TargetSubject, false));
        // The store gets a copy loaded from the raw bytes, which holds only the public
        // certificate. The same copy is removed at exit.
        var trusted = X509CertificateLoader.LoadCertificate(Certificate.RawData);
        store.Add(trusted);
        // Cleanup runs when the process exits: it removes the trusted copy and deletes the whole
        // run root.
        AppDomain.CurrentDomain.ProcessExit += (_, _) =>
        {
            using var userRoot = new X509Store(StoreName.Root, StoreLocation.CurrentUser);
            userRoot.Open(OpenFlags.ReadWrite);
            userRoot.Remove(trusted);
            Directory.Delete(Root, true);
        };
    }

    public static string Root { get; }

    public static X509Certificate2 Certificate { get; }

    public string SettingsFile { get; } = Path.Combine(Root, "sharedServiceSettings.xml");

    /// <summary>
    /// Resets the shared files. The service state comes from the argument, the registry file is
    /// deleted, and the bindings hold one binding on 443 with the old thumbprint. The settings XML
    /// starts with port 443.
    /// </summary>
    public ServiceManagerRun(string serviceState)
    {
        File.WriteAllText(Path.Combine(Root, "RPACentral.json"), serviceState);
        File.Delete(Path.Combine(Root, "registry.json"));
        File.WriteAllText(Path.Combine(Root, "httpbindings.txt"), $"sslcert ipport=0.0.0.0:443 certhash={OldThumbprint} appid=x\n");
        File.WriteAllText(SettingsFile, "<configuration><RpaStartupConfiguration><ServiceIpAddress>0.0.0.0</ServiceIpAddress>"
            + $"<ServicePort>443</ServicePort><HttpsCertificateThumbprint>{OldThumbprint}</HttpsCertificateThumbprint>"
            + "<ServiceUrl>127.0.0.1</ServiceUrl></RpaStartupConfiguration></configuration>");
    }

    public string ServiceState => File.ReadAllText(Path.Combine(Root, "RPACentral.json"));

    public string Bindings => File.ReadAllText(Path.Combine(Root, "httpbindings.txt"));

    /// <summary>
    /// Every old value matches what the constructor wrote. The new thumbprint is the trusted
    /// certificate's, so the verify step can reach a ping target that uses it.
    /// </summary>
    public static string[] HttpsArgs(int newPort) => new[]
    {
        "--updatehttpscert", "--newthumbprint", Certificate.Thumbprint, "--newserviceport", newPort.ToString(),
        "--newserviceipaddress", "0.0.0.0", "--newserviceuri", "127.0.0.1", "--oldthumbprint", OldThumbprint,
        "--oldserviceport", "443", "--oldserviceipaddress", "0.0.0.0", "--oldserviceuri", "127.0.0.1",
    };

    /// <summary>
    /// The step manager from the program's own container, its settings file pointed at the run's copy.
    /// </summary>
    public IConfigurationStepManager StepManager(params string[] args)
    {
        // Later configuration sources override earlier ones. The in-memory entry therefore
        // redirects SettingsFilePath to the run's copy, while everything else comes from the
        // program's own files.
        var config = new ConfigurationBuilder()
            .AddJsonFile("appsettings.json", false, false)
            .AddXmlFile("configurationTargets.xml", false, false)
            .AddInMemoryCollection(new Dictionary<string, string?> { ["SharedServiceConfigurationTargets:SettingsFilePath"] = SettingsFile })
            .Build();
        var services = new ServiceCollection();
        var startup = new Startup(config);
        startup.ConfigureServices(services);
        // The restart configuration from the arguments is added before Build, so the steps of the
        // resolved manager follow the flags.
        return startup.ConfigureContainer(services).AddRestartConfiguration(args).Build().Resolve<IConfigurationStepManager>();
    }

    /// <summary>
    /// A stand-in for RPA Central answering GET /api/ping over https on 127.0.0.1.
    /// </summary>
    public static async Task<WebApplication> StartPingTarget(int port)
    {
        var builder = WebApplication.CreateSlimBuilder();
        // The target listens only on loopback and serves the trusted certificate.
        builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Loopback, port, o => o.UseHttps(Certificate)));
        var app = builder.Build();
        app.MapGet("/api/ping", () => "pong");
        await app.StartAsync();
        return app;
    }

    public static int FreePort()
    {
        // Port 0 lets the operating system choose a free port. The port is read back and the
        // listener released, so the caller can bind to it.
        var listener = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }
}
