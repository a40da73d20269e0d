using FoxCentral.Host.Tests;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;

namespace FoxCentral.Licence.Tests;

/// <summary>
/// RPA Central's start (unlicensed) with its licence API pointed at the outside servers' stand-in,
/// which this fixture starts on a free port; a credential store of its own keeps the keys.
/// </summary>
public sealed class LicenceHostFixture : RpaCentralHostFixture, IAsyncLifetime
{
    public OutsideServersFixture Servers { get; } = new();

    async Task IAsyncLifetime.InitializeAsync()
    {
        Environment.SetEnvironmentVariable("CREDENTIAL_STORE_DIR", Directory.CreateTempSubdirectory("rpac-credentials").FullName);
        await Servers.InitializeAsync();
        await InitializeAsync();
    }

    protected override void ConfigureHost(IHostBuilder hostBuilder) =>
        hostBuilder.ConfigureAppConfiguration(c => c.AddInMemoryCollection(new Dictionary<string, string>
        {
            ["LicensingApiSettings:BaseAddress"] = Servers.BaseAddress
        }));

    async Task IAsyncLifetime.DisposeAsync()
    {
        await DisposeAsync();
        await Servers.DisposeAsync();
    }
}
