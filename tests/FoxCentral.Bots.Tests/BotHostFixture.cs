using System.Net;
using System.Net.Http.Headers;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Integration.Clients;
using FoxCentral.Licensed.Tests;
using Newtonsoft.Json.Linq;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Server.HttpSys;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;

namespace FoxCentral.Bots.Tests;

/// <summary>
/// The licensed host served by Kestrel on a free 127.0.0.1 port (its hub needs a real connection),
/// with bots played by FoxCentralClient from this machine as this process's user.
/// </summary>
public class BotHostFixture : LicensedHostFixture
{
    public string Url { get; } = $"http://127.0.0.1:{FreePort()}/";

    /// <summary>The user the client signs in as where there are no Windows credentials.</summary>
    public static string BotUser => Environment.UserDomainName + "\\" + Environment.UserName;

    protected override void ConfigureHost(IHostBuilder hostBuilder)
    {
        base.ConfigureHost(hostBuilder);
        // A one-machine install: RPA Central on "localhost", where the first bot of this machine
        // is enabled on connecting.
        hostBuilder.ConfigureAppConfiguration(c => c.AddInMemoryCollection(new Dictionary<string, string>
        {
            ["RpaStartupConfiguration:ServiceUrl"] = "localhost",
            // The status check asks the bots every second (not every 30).
            ["BotStatusCheckSettings:MillisecondPeriod"] = "1000",
            // A failed NWC callback is retried after a second (not a minute).
            ["NwcCallbackRetrySettings:MillisecondPeriod"] = "1000"
        }));
        hostBuilder.ConfigureWebHost(web => web.UseKestrel().ConfigureServices(services =>
            services.Configure<HttpSysOptions>(options =>
            {
                options.UrlPrefixes.Clear();
                options.UrlPrefixes.Add(Url);
            })));
    }

    /// <summary>
    /// The licence the licence server would have given (Enterprise, with its edition and a site
    /// licence), set by the test's own code on the host's metadata singleton.
    /// </summary>
    public void SetFullLicence()
    {
        var accessor = Host.Services.GetRequiredService<IProductKeyMetadataAccessor>();
        typeof(ProductKeyMetadataManagerProvider).GetProperty("ProductKeyInformation", BindingFlags.Instance | BindingFlags.NonPublic)!
            .SetValue(accessor, new ProductKeyMetadata
            {
                IsValid = true, EditionId = 300, Edition = new EditionMetadata { EditionId = 300 }, BotflowSiteLicense = true
            });
    }

    public HttpClient Client(string user = AdminUser)
    {
        var client = new HttpClient { BaseAddress = new Uri(Url) };
        client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":unchecked")));
        return client;
    }

    public FoxCentralClient NewBot(string version = "18.1.0") => new(Url, Environment.MachineName, version, "Bot1");

    public async Task<FoxCentralClient> ConnectBot(string version = "18.1.0")
    {
        var bot = NewBot(version);
        await bot.StartConnection();
        return bot;
    }

    /// <summary>Waits (up to 20 s) until the condition holds: the hub's work runs after its replies.</summary>
    public static async Task Until(Func<Task<bool>> condition)
    {
        for (var i = 0; i < 200; i++, await Task.Delay(100))
        {
            if (await condition())
            {
                return;
            }
        }
        Assert.Fail("The condition did not hold within 20 s.");
    }

    /// <summary>Changes the host's database directly, as the test's own setup.</summary>
    public async Task Db(Action<FoxCentralContext> change)
    {
        using var scope = Host.Services.CreateScope();
        var db = scope.ServiceProvider.GetRequiredService<FoxCentralContext>();
        change(db);
        await db.SaveChangesAsync();
    }

    public async Task<JArray> Bots() => JArray.Parse(await Client().GetStringAsync("api/bots"));

    public static int FreePort()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }
}
