using System.Net;
using System.Text;
using FoxCentral.Host.Tests;
using FoxCentral.Infrastructure.Providers;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Licence.Tests;

public class LicenseControllerTests : IClassFixture<LicenceHostFixture>
{
    private readonly LicenceHostFixture fixture;
    private readonly HttpClient admin;

    public LicenseControllerTests(LicenceHostFixture fixture)
    {
        this.fixture = fixture;
        admin = fixture.CreateClient(RpaCentralHostFixture.AdminUser);
    }

    private Task<HttpResponseMessage> Post(string path, string licenseKey) =>
        admin.PostAsync("/api/license/" + path, new StringContent(new JObject { ["licenseKey"] = licenseKey }.ToString(), Encoding.UTF8, "application/json"));

    private async Task<int> RefusedCount() => (await fixture.Servers.Received("licence/received")).Count;

    [Fact]
    public async Task Activation_is_refused_by_the_licence_service_and_leaves_no_licence()
    {
        var response = await Post("activate", "ABCDE-12345");

        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
        Assert.Contains("The license key is invalid.", await response.Content.ReadAsStringAsync());
        Assert.Contains(await fixture.Servers.Received("licence/received"),
            r => (int)r["status"] == 401 && ((string)r["body"]).Contains("ABCDE-12345"));
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/license")).StatusCode);
    }

    [Fact]
    public async Task An_empty_key_is_rejected_before_any_call()
    {
        var before = await RefusedCount();

        Assert.Equal(HttpStatusCode.BadRequest, (await Post("activate", "")).StatusCode);
        Assert.Equal(HttpStatusCode.BadRequest, (await Post("edit", "")).StatusCode);
        Assert.Equal(before, await RefusedCount());
    }

    [Fact]
    public async Task Activate_with_sql_checks_the_database_before_the_licence()
    {
        var before = await RefusedCount();

        var response = await admin.PostAsync("/api/license/activate-with-sql", new StringContent(
            "{\"licenseKey\":\"ABCDE-12345\",\"useConnectionString\":true}", Encoding.UTF8, "application/json"));

        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
        Assert.Contains("Failed to validate connection", await response.Content.ReadAsStringAsync());
        Assert.Equal(before, await RefusedCount());
    }

    [Fact]
    public async Task Edit_is_refused_as_an_invalid_key()
    {
        var response = await Post("edit", "FGHIJ-67890");

        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
        var error = JObject.Parse(await response.Content.ReadAsStringAsync());
        Assert.Equal("The license key is invalid.", (string)error["errorMessage"]);
    }

    [Fact]
    public async Task Deactivation_needs_a_licence_and_is_refused_by_the_licence_service()
    {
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
            apiKeys.Clear();
        }
    }
}
