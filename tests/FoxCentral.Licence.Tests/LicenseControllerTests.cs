using System.Net;
using System.Text;
using SqlConfiguration = FoxCentral.Domain.SqlConfiguration;
using FoxCentral.Host.Tests;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Providers;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;
using Npgsql;

namespace FoxCentral.Licence.Tests;

public class LicenseControllerTests : IClassFixture<LicenceHostFixture>
{
    private readonly LicenceHostFixture fixture;
    /// <summary>
    /// xUnit builds a new instance of the class for each test, so each test gets its own client for
    /// the fixture's admin user on the shared host.
    /// </summary>
    private readonly HttpClient admin;

    public LicenseControllerTests(LicenceHostFixture fixture)
    {
        this.fixture = fixture;
        admin = fixture.CreateClient(RpaCentralHostFixture.AdminUser);
    }

    /// <summary>
    /// The path is appended to "/api/license/", so "activate" posts to /api/license/activate. The
    /// body is {"licenseKey": key}.
    /// </summary>
    private Task<HttpResponseMessage> Post(string path, string licenseKey) =>
        admin.PostAsync("/api/license/" + path, new StringContent(new JObject { ["licenseKey"] = licenseKey }.ToString(), Encoding.UTF8, "application/json"));

    private async Task<int> RefusedCount() => (await fixture.Servers.Received("licence/received")).Count;

    /// <summary>
    /// Unlike Post, this takes the full path and the whole JSON body.
    /// </summary>
    private Task<HttpResponseMessage> PostSql(string path, JObject body) =>
        admin.PostAsync(path, new StringContent(body.ToString(), Encoding.UTF8, "application/json"));

    /// <summary>
    /// The fixture's role on RPACentralWeb and RPACentralKeys, the database names the check asks for
    /// (made here where missing), as connection strings and in server mode.
    /// </summary>
    private async Task<JObject> RpacDatabases(string password = null)
    {
        // Connects to the "postgres" maintenance database, because the two target databases may
        // not exist yet.
        var builder = new NpgsqlConnectionStringBuilder(fixture.ConnectionString) { Database = "postgres" };
        await using var connection = new NpgsqlConnection(builder.ConnectionString);
        await connection.OpenAsync();
        foreach (var name in new[] { "RPACentralWeb", "RPACentralKeys" })
        {
            // The existence check is parameterised; ExecuteScalarAsync returns null when no row
            // matches.
            await using var exists = new NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @name", connection) { Parameters = { new("name", name) } };
            if (await exists.ExecuteScalarAsync() == null)
            {
                // CREATE DATABASE takes no parameter for the name, so the name is written in as a
                // quoted identifier; the quotes keep its mixed case.
                await using var create = new NpgsqlCommand($"CREATE DATABASE \"{name}\"", connection);
                await create.ExecuteNonQueryAsync();
            }
        }
        // With no password given, the fixture's own password is kept. Passing "wrong" changes only
        // the password, so the connection fails at authentication and not at host or database
        // lookup.
        builder.Password = password ?? builder.Password;
        // The result carries both forms the endpoint accepts: full connection strings (used when
        // useConnectionString is true) and server, user and password (server mode).
        return new JObject
        {
            ["rpacWebConnectionString"] = new NpgsqlConnectionStringBuilder(builder.ConnectionString) { Database = "RPACentralWeb" }.ConnectionString,
            ["rpacKeysConnectionString"] = new NpgsqlConnectionStringBuilder(builder.ConnectionString) { Database = "RPACentralKeys" }.ConnectionString,
            ["serverName"] = builder.Host, ["username"] = builder.Username, ["password"] = builder.Password
        };
    }

    [Fact]
    public async Task Validate_sql_connections_opens_PostgreSQL_connections_and_reports_its_errors()
    {
        var good = await RpacDatabases();
        good["useConnectionString"] = true;
        // First pass: both connection strings point at the databases just ensured, so both checks
        // succeed.
        var result = JObject.Parse(await (await PostSql("/api/applicationinfo/validate-sql-connections", good)).Content.ReadAsStringAsync());
        Assert.True((bool)result["rpacWebDBConnectionSuccess"] && (bool)result["rpacKeysDBConnectionSuccess"]);

        var wrongPassword = await RpacDatabases("wrong");
        wrongPassword["useConnectionString"] = true;
        result = JObject.Parse(await (await PostSql("/api/applicationinfo/validate-sql-connections", wrongPassword)).Content.ReadAsStringAsync());
        Assert.False((bool)result["rpacWebDBConnectionSuccess"]);
        // The error text is PostgreSQL's own message, passed through in rpacKeysDBConnectionError.
        Assert.Contains("password authentication failed", (string)result["rpacKeysDBConnectionError"]);

        good["useConnectionString"] = false;
        // The same body with useConnectionString false makes the endpoint build its connections
        // from serverName, username and password.
        result = JObject.Parse(await (await PostSql("/api/applicationinfo/validate-sql-connections", good)).Content.ReadAsStringAsync());
        Assert.True((bool)result["rpacWebDBConnectionSuccess"] && (bool)result["rpacKeysDBConnectionSuccess"]);
    }

    [Fact]
    public async Task Activate_with_sql_with_good_connections_is_refused_by_the_licence_service()
    {
        var body = await RpacDatabases();
        body["useConnectionString"] = true;
        body["licenseKey"] = "KLMNO-24680";

        var response = await PostSql("/api/license/activate-with-sql", body);

        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
        Assert.Contains("The license key is invalid.", await response.Content.ReadAsStringAsync());
        Assert.Contains(await fixture.Servers.Received("licence/received"), r => ((string)r["body"]).Contains("KLMNO-24680"));
    }

    [Fact]
    public async Task Activate_with_sql_skipping_activation_stores_the_configuration_and_asks_for_the_restart()
    {
        var body = await RpacDatabases();
        body["useConnectionString"] = true;
        body["skipLicenseActivation"] = true;
        // The registry helper comes from the host's container, so the test reads the same stored
        // configuration the API wrote.
        var registry = fixture.Host.Services.GetRequiredService<IRegistryHelper>();
        try
        {
            Assert.Equal(HttpStatusCode.OK, (await PostSql("/api/license/activate-with-sql", body)).StatusCode);

            Assert.Equal(SqlConfiguration.Advanced, registry.GetSqlConfiguration());
            // A fresh SqlConfigurationProvider returns the posted strings, so they were persisted
            // rather than held in an instance.
            Assert.Equal(((string)body["rpacWebConnectionString"], (string)body["rpacKeysConnectionString"]), new SqlConfigurationProvider().GetRpacDbConnectionStrings());
            // RPA Central runs the service manager five seconds later.
            for (var i = 0; i < 100 && !File.Exists(fixture.ServiceManagerRuns); i++) await Task.Delay(100);
            // The polling loop above waits at most 100 × 100 ms = 10 s. If the recorder never
            // wrote its file, ReadAllText throws here and the test fails.
            Assert.Contains("--restartapp", File.ReadAllText(fixture.ServiceManagerRuns));
        }
        finally
        {
            // Later requests of this host's tests stay on the fixture's own database.
            registry.SaveSqlConfig(SqlConfiguration.NotSet);
            // Clears the stored connection strings as well as the configuration mode.
            new SqlConfigurationProvider().ClearRpacDbConnectionStrings();
        }
    }

    [Fact]
    public async Task Activation_is_refused_by_the_licence_service_and_leaves_no_licence()
    {
        var response = await Post("activate", "ABCDE-12345");

        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
        Assert.Contains("The license key is invalid.", await response.Content.ReadAsStringAsync());
        Assert.Contains(await fixture.Servers.Received("licence/received"),
            r => (int)r["status"] == 401 && ((string)r["body"]).Contains("ABCDE-12345"));
        // After the refusal, GET /api/license answers 404, so no licence was stored.
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/license")).StatusCode);
    }

    [Fact]
    public async Task An_empty_key_is_rejected_before_any_call()
    {
        var before = await RefusedCount();

        Assert.Equal(HttpStatusCode.BadRequest, (await Post("activate", "")).StatusCode);
        Assert.Equal(HttpStatusCode.BadRequest, (await Post("edit", "")).StatusCode);
        // Both empty-key requests are refused with 400 before the API makes any call to the
        // licence service.
        Assert.Equal(before, await RefusedCount());
    }

    [Fact]
    public async Task Activate_with_sql_checks_the_database_before_the_licence()
    {
        var before = await RefusedCount();

        // The body asks for connection strings but gives none, so connection validation fails
        // first.
        var response = await admin.PostAsync("/api/license/activate-with-sql", new StringContent(
            "{\"licenseKey\":\"ABCDE-12345\",\"useConnectionString\":true}", Encoding.UTF8, "application/json"));

        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
        Assert.Contains("Failed to validate connection", await response.Content.ReadAsStringAsync());
        // No licence call was made, so the key was never sent.
        Assert.Equal(before, await RefusedCount());
    }

    [Fact]
    public async Task Edit_is_refused_as_an_invalid_key()
    {
        var response = await Post("edit", "FGHIJ-67890");

        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
        var error = JObject.Parse(await response.Content.ReadAsStringAsync());
        // The error body is JSON with an errorMessage field.
        Assert.Equal("The license key is invalid.", (string)error["errorMessage"]);
    }

    [Fact]
    public async Task Deactivation_needs_a_licence_and_is_refused_by_the_licence_service()
    {
        // With no stored API key, deactivation stops at "No license found." without calling out.
        Assert.Contains("No license found.", await (await Post("deactivate", null)).Content.ReadAsStringAsync());

        // The test's own call stores an API key (one the licence service never gave) to reach it.
        var apiKeys = fixture.Host.Services.GetRequiredService<ILicenseAPIKeyProvider>();
        apiKeys.SetAPIKey("not-a-granted-api-key");
        try
        {
            var response = await Post("deactivate", null);

            Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
            Assert.Contains("your license was not deactivated", await response.Content.ReadAsStringAsync());
            Assert.Contains(await fixture.Servers.Received("licence/received"),
                r => (string)r["method"] == "DELETE" && (int)r["status"] == 403);
        }
        finally
        {
            // Clearing the key keeps later tests on the shared host from seeing a licence.
            apiKeys.Clear();
        }
    }
}
