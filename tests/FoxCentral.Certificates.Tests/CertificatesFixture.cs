using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using FoxCentral.Infrastructure.Repositories.ProtectionCertificate;
using FoxCentral.Bots.Tests;
using FoxCentral.Web;
using Autofac;
using ProtectionCertificates = FoxCentral.Infrastructure.Models.ProtectionCertificates;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;

namespace FoxCentral.Certificates.Tests;

/// <summary>
/// The licensed host served by Kestrel (BotHostFixture), its ServiceManagerExecutablePath
/// pointed at the service manager (008) built into ServiceManager/ beside the tests, and the Windows stand-ins (cmd.exe/netsh on PATH, the service,
/// the registry) kept in one run folder. The test's certificate is in the current user's store and
/// is the one trusted root of the service manager's verify step (SSL_CERT_FILE). RPA Central's
/// folder (the tests' own) holds the sharedServiceSettings.xml that the service manager rewrites;
/// the shipped one is put back before and after.
/// </summary>
public class CertificatesFixture : BotHostFixture, IDisposable
{
    public const string RegistryKey = @"Software\WOW6432Node\MireNix\RPA Central";
    // Named after this machine, whose name the listing resolves locally.
    private static readonly string Subject = $"CN={Environment.MachineName}, O=FoxCentral.Certificates.Tests";

    public CertificatesFixture()
    {
        RestoreSettings();
        RunFolder = Directory.CreateTempSubdirectory("rpac-certificates").FullName;
        Environment.SetEnvironmentVariable("PATH", Path.Combine(AppContext.BaseDirectory, "WindowsCommands") + ":" + Environment.GetEnvironmentVariable("PATH"));
        Environment.SetEnvironmentVariable("RPA_SERVICES_DIR", RunFolder);
        Environment.SetEnvironmentVariable("RPA_NETSH_DIR", RunFolder);
        File.WriteAllText(Path.Combine(RunFolder, "RPACentral.json"), "{\"Status\":\"Running\"}");

        using var key = RSA.Create(2048);
        var request = new CertificateRequest(Subject, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var names = new SubjectAlternativeNameBuilder();
        names.AddIpAddress(IPAddress.Loopback);
        request.CertificateExtensions.Add(names.Build());
        request.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
        request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(new OidCollection { new Oid("1.3.6.1.5.5.7.3.1") }, false));
        Certificate = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(1));
        var pem = Path.Combine(RunFolder, "trusted.pem");
        File.WriteAllText(pem, Certificate.ExportCertificatePem());
        Environment.SetEnvironmentVariable("SSL_CERT_FILE", pem);
        using var store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
        store.Open(OpenFlags.ReadWrite);
        store.RemoveRange(store.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, Subject, false));
        store.Add(Certificate);

        // Startup's hook for tests, after the fixtures' own: the licence server's managed
        // certificate, supplied by the test's own code.
        var overrides = typeof(Startup).GetField("IntegrationTestOverrides", BindingFlags.NonPublic | BindingFlags.Static)!;
        overrides.SetValue(null, (Action<ContainerBuilder>)overrides.GetValue(null) + (b => b.RegisterType<ManagedCertificates>().As<IRemoteKeyProtectionCertificateRepository>()));
    }

    /// <summary>The managed certificates the licence server would give: a new key protection certificate.</summary>
    private sealed class ManagedCertificates : IRemoteKeyProtectionCertificateRepository
    {
        private static readonly X509Certificate2 Managed = new CertificateRequest("CN=Managed", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            .CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(1));

        public Task<ProtectionCertificates> GetCertificates() =>
            Task.FromResult(new ProtectionCertificates { KeyProtectCertificate = Managed, KeyUnprotectCertificates = new List<X509Certificate2>() });
    }

    /// <summary>Holds the service stand-in's state file, the netsh bindings and the trusted certificate.</summary>
    public string RunFolder { get; }

    public X509Certificate2 Certificate { get; }

    public static string SettingsFile => Path.Combine(AppContext.BaseDirectory, "sharedServiceSettings.xml");

    private static void RestoreSettings() => File.Copy(Path.Combine(AppContext.BaseDirectory, "Shipped", "sharedServiceSettings.xml"), SettingsFile, true);

    protected override void ConfigureHost(IHostBuilder hostBuilder)
    {
        base.ConfigureHost(hostBuilder);
        hostBuilder.ConfigureAppConfiguration(c => c.AddInMemoryCollection(new Dictionary<string, string>
        {
            ["ServiceManagerExecutablePath"] = Path.Combine(AppContext.BaseDirectory, "ServiceManager", "MireNix.ServiceManager")
        }));
    }

    public void Dispose()
    {
        using var store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
        store.Open(OpenFlags.ReadWrite);
        store.Remove(Certificate);
        RestoreSettings();
        Directory.Delete(RunFolder, true);
    }
}
