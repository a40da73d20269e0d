using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Newtonsoft.Json.Linq;
using OutsideServersStandIn;

namespace FoxCentral.Licence.Tests;

/// <summary>
/// Starts the outside servers' stand-in in-process on a free 127.0.0.1 port.
/// </summary>
public sealed class OutsideServersFixture : IAsyncLifetime
{
    private WebApplication app;

    public string BaseAddress { get; private set; }

    public async Task InitializeAsync()
    {
        // Port 0 lets the operating system choose a free port.
        app = OutsideServers.Create(new[] { "--urls", "http://127.0.0.1:0" });
        await app.StartAsync();
        // The chosen port is known only after StartAsync. The trailing "/" lets callers append
        // relative paths such as "licence/received".
        BaseAddress = app.Services.GetService(typeof(IServer)) is IServer server
            ? server.Features.Get<IServerAddressesFeature>()!.Addresses.First() + "/"
            : throw new InvalidOperationException("No server");
    }

    /// <summary>
    /// Each call opens its own HttpClient. GetStringAsync throws on a non-success status, so a
    /// missing record path fails the test.
    /// </summary>
    public async Task<JArray> Received(string path)
    {
        using var client = new HttpClient();
        return JArray.Parse(await client.GetStringAsync(BaseAddress + path));
    }

    public async Task DisposeAsync() => await app.DisposeAsync();
}
