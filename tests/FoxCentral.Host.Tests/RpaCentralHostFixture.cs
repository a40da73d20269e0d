using System.Net.Http.Headers;
using System.Reflection;
using System.Text;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.TestHost;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
using Npgsql;
using RpaCentral.ServiceHost;
using Xunit;

namespace FoxCentral.Host.Tests;

/// <summary>
/// RPA Central built through its own start (Program.CreateHostBuilder) with the settings files it
/// ships, served in-process, on a PostgreSQL database of its own that is dropped afterwards. The
/// base connection string is RPA_TEST_POSTGRES, else the shipped appsettings.json's FoxCentralDb.
/// Requests sign in through the Windows sign-in stand-in (HTTP Basic, DOMAIN\name).
/// </summary>
public class RpaCentralHostFixture : IAsyncLifetime
{
    /// <summary>The root admin the shipped sharedServiceSettings.xml names.</summary>
    public const string AdminUser = @"RPADEV\admin";

    private readonly bool isLicensed;
    private readonly List<IHost> hosts = new();

    public RpaCentralHostFixture() : this(false)
    {
    }

    protected RpaCentralHostFixture(bool isLicensed)
    {
        this.isLicensed = isLicensed;
    }

    public string ConnectionString { get; private set; }

    public IHost Host { get; private set; }

    public async Task InitializeAsync()
    {
        // The start reads its settings, wwwroot and directory.json from the working directory.
        Directory.SetCurrentDirectory(AppContext.BaseDirectory);
        Environment.SetEnvironmentVariable("RPA_REGISTRY_DIR", Directory.CreateTempSubdirectory("rpac-registry").FullName);

        var shipped = new ConfigurationBuilder().AddJsonFile("appsettings.json").Build();
        var builder = new NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("RPA_TEST_POSTGRES") ?? shipped.GetConnectionString("FoxCentralDb"))
        {
            Database = "rpac_test_" + Guid.NewGuid().ToString("N")
        };
        ConnectionString = builder.ConnectionString;
        Host = await StartHostAsync();
    }

    /// <summary>Builds and starts another host on the same database (a later start).</summary>
    public async Task<IHost> StartHostAsync()
    {
        // Main builds this configuration before the host's server options read it.
        var config = new ConfigurationBuilder()
            .AddJsonFile("servicessettings.json", false, false)
            .AddXmlFile("sharedServiceSettings.xml", false, false)
            .Build();
        typeof(Program).GetField("config", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, config);

        var hostBuilder = Program.CreateHostBuilder(Array.Empty<string>(), false, isLicensed)
            .ConfigureAppConfiguration(c => c.AddInMemoryCollection(new Dictionary<string, string>
            {
                ["ConnectionStrings:FoxCentralDb"] = ConnectionString,
                ["ConnectionStrings:FoxCentralKeysDb"] = ConnectionString
            }))
            .ConfigureWebHost(web => web.UseTestServer());
        ConfigureHost(hostBuilder);
        var host = hostBuilder.Build();
        hosts.Add(host);
        await host.StartAsync();
        return host;
    }

    /// <summary>For fixtures that build on this one: more settings or services before the build.</summary>
    protected virtual void ConfigureHost(IHostBuilder hostBuilder)
    {
    }

    /// <summary>A client of the given host (default: the first) signed in as the user, or anonymous when null.</summary>
    public HttpClient CreateClient(string user, IHost host = null)
    {
        var client = (host ?? Host).GetTestClient();
        if (user != null)
        {
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":unchecked")));
        }
        return client;
    }

    public async Task DisposeAsync()
    {
        foreach (var host in hosts)
        {
            await host.StopAsync();
            host.Dispose();
        }

        NpgsqlConnection.ClearAllPools();
        var builder = new NpgsqlConnectionStringBuilder(ConnectionString);
        var database = builder.Database;
        builder.Database = "postgres";
        await using var connection = new NpgsqlConnection(builder.ConnectionString);
        await connection.OpenAsync();
        await using var command = new NpgsqlCommand($"DROP DATABASE IF EXISTS \"{database}\" WITH (FORCE)", connection);
        await command.ExecuteNonQueryAsync();
    }
}
