using System.Collections.Specialized;
using System.Net;
using System.Net.Http.Json;
using System.Reflection;
using Autofac;
using FoxCentral.Domain;
using FoxCentral.Host.Tests;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Newtonsoft.Json.Linq;
using OutsideServersStandIn;
using Quartz;
using Quartz.Impl;

// The hosts share the process's statics (working directory, credential store folder, start settings).
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace FoxCentral.Licensed.Tests;

/// <summary>
/// RPA Central's licensed start (Startup, isLicensed: true) in Development with local data
/// protection, its licence API pointed at the outside servers' stand-in (which refuses) on a free
/// port. The licence state the licence server would have given is supplied here, by the test's own
/// code: keys in this fixture's own credential store folder and the product key metadata in the
/// singleton that holds it.
/// </summary>
public class LicensedHostFixture : RpaCentralHostFixture, IAsyncLifetime
{
    private WebApplication servers;

    public LicensedHostFixture() : base(true)
    {
    }

    /// <summary>The outside servers' stand-in (licence API, NWC receiver, state validation).</summary>
    public string ServersAddress { get; private set; }

    async Task IAsyncLifetime.InitializeAsync()
    {
        Environment.SetEnvironmentVariable("ASPNETCORE_ENVIRONMENT", "Development");
        Environment.SetEnvironmentVariable("CREDENTIAL_STORE_DIR", Directory.CreateTempSubdirectory("rpac-credentials").FullName);
        new ProductKeyProvider().SetProductKey("test-product-key");
        new LicenseAPIKeyProvider().SetAPIKey("test-api-key");

        servers = OutsideServers.Create(new[] { "--urls", "http://127.0.0.1:0" });
        await servers.StartAsync();
        ServersAddress = servers.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>()!.Addresses.First() + "/";

        await InitializeAsync();
        SetLicence(Host);
    }

    /// <summary>Gives the host's metadata singleton a valid licence (Enterprise edition unless told otherwise).</summary>
    public static void SetLicence(IHost host, int editionId = 300)
    {
        var accessor = host.Services.GetRequiredService<IProductKeyMetadataAccessor>();
        typeof(ProductKeyMetadataManagerProvider).GetProperty("ProductKeyInformation", BindingFlags.Instance | BindingFlags.NonPublic)!
            .SetValue(accessor, new ProductKeyMetadata { IsValid = true, EditionId = editionId, Edition = new EditionMetadata { EditionId = editionId } });
    }

    /// <summary>Points the directory stand-in (RPA_DIRECTORY_FILE) at a copy of the shipped directory.json with these users added.</summary>
    public static void UseDirectoryWith(params JObject[] users)
    {
        var directory = JObject.Parse(System.IO.File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "directory.json")));
        foreach (var user in users) ((JArray)directory["Users"]).Add(user);
        var path = Path.Combine(Directory.CreateTempSubdirectory("rpac-directory").FullName, "directory.json");
        System.IO.File.WriteAllText(path, directory.ToString());
        Environment.SetEnvironmentVariable("RPA_DIRECTORY_FILE", path);
    }

    /// <summary>The admin adds a directory user (RPADEV\name) with this role; answers its id.</summary>
    public async Task<int> AddUserAsync(string name, UserRole role, bool enabled = true)
    {
        var response = await CreateClient(AdminUser).PostAsync("/api/users", JsonContent.Create(new { username = @"RPADEV\" + name, role, enabled }));
        Assert.Equal(HttpStatusCode.OK, response.StatusCode);
        return (int)JObject.Parse(await response.Content.ReadAsStringAsync())["id"];
    }

    protected override void ConfigureHost(IHostBuilder hostBuilder) =>
        hostBuilder.ConfigureAppConfiguration(c => c.AddInMemoryCollection(new Dictionary<string, string>
            {
                ["Encryption:UseLocal"] = "true",
                ["LicensingApiSettings:BaseAddress"] = ServersAddress
            }))
            // The background services wait out their period on stopping; the tests don't.
            .ConfigureServices(s => s.Configure<HostOptions>(o => o.ShutdownTimeout = TimeSpan.FromSeconds(1)));

    static LicensedHostFixture() =>
        // Through Startup's hook for tests (its registrations come last): a scheduler of its own
        // per host, so that a second start (StartHostAsync) can run beside the first.
        typeof(Startup).GetField("IntegrationTestOverrides", BindingFlags.NonPublic | BindingFlags.Static)!.SetValue(null,
            new Action<ContainerBuilder>(b =>
            {
                var name = "RpaCentral-" + Guid.NewGuid();
                b.Register(_ => new StdSchedulerFactory(new NameValueCollection { ["quartz.scheduler.instanceName"] = name })).As<ISchedulerFactory>();
            }));

    async Task IAsyncLifetime.DisposeAsync()
    {
        await DisposeAsync();
        await servers.DisposeAsync();
    }
}
