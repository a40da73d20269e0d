using FoxCentral.Host.Tests;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;

namespace FoxCentral.Licence.Tests;

/// <summary>
/// RPA Central's start (unlicensed) with its licence API pointed at the outside servers' stand-in,
/// which this fixture starts on a free port; a credential store of its own keeps the keys. Its
/// service manager is a recorder of the arguments RPA Central runs it with (through the cmd.exe
/// stand-in on PATH).
/// </summary>
public sealed class LicenceHostFixture : RpaCentralHostFixture, IAsyncLifetime
{
    public OutsideServersFixture Servers { get; } = new();

    /// <summary>Where the service manager's recorder writes each run's arguments.</summary>
    public string ServiceManagerRuns { get; } = Path.Combine(Directory.CreateTempSubdirectory("rpac-service-manager").FullName, "runs");

    async Task IAsyncLifetime.InitializeAsync()
    {
        Environment.SetEnvironmentVariable("CREDENTIAL_STORE_DIR", Directory.CreateTempSubdirectory("rpac-credentials").FullName);
        Environment.SetEnvironmentVariable("PATH", Path.Combine(AppContext.BaseDirectory, "WindowsCommands") + ":" + Environment.GetEnvironmentVariable("PATH"));
        File.WriteAllText(ServiceManagerRuns + ".sh", $"#!/bin/sh\necho \"$@\" >> '{ServiceManagerRuns}'\n");
        File.SetUnixFileMode(ServiceManagerRuns + ".sh", UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
        await Servers.InitializeAsync();
        await InitializeAsync();
    }

    protected override void ConfigureHost(IHostBuilder hostBuilder) =>
        hostBuilder.ConfigureAppConfiguration(c => c.AddInMemoryCollection(new Dictionary<string, string>
        {
            ["LicensingApiSettings:BaseAddress"] = Servers.BaseAddress,
            ["ServiceManagerExecutablePath"] = ServiceManagerRuns + ".sh"
        }));

    async Task IAsyncLifetime.DisposeAsync()
    {
        await DisposeAsync();
        await Servers.DisposeAsync();
    }
}
