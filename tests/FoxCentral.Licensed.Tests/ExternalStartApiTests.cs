/*
 * Drives one job-botflow through the external start API from end to end. The job-botflow is
 * listed, fetched and described by a JSON schema, then started with a callback URL and a
 * correlation id, and the queued instance is read back from the database. Terminating that
 * instance makes the host post its finish report to the callback on the outside servers, whose log
 * of received requests is then checked.
 */
using System.Net;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Licensed.Tests;

/// <summary>The external start API: /api/jobs and /api/jobinstances, answered to the NWC callback stand-in.</summary>
public class ExternalStartApiTests : IClassFixture<LicensedHostFixture>
{
    private readonly LicensedHostFixture fixture;
    private readonly HttpClient admin;

    public ExternalStartApiTests(LicensedHostFixture fixture)
    {
        this.fixture = fixture;
        // xUnit builds a new test-class instance for each test, so each test gets its own admin
        // client on the shared host.
        admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
    }

    [Fact]
    public async Task Jobs_ListGetSchemaStartWithCallback_AndTheInstanceInputs()
    {
        var jobId = await PublishedJobBotflows.CreatePublishedAsync(fixture, admin, "External", withInput: true);

        var jobs = JArray.Parse(await admin.GetStringAsync("/api/jobs?includeParallel=false&includeUnpublished=false"));
        var job = JObject.Parse(await admin.GetStringAsync($"/api/jobs/{jobId}"));
        var schema = JObject.Parse(await admin.GetStringAsync($"/api/jobs/{jobId}/schema"));
        // The list gives job ids as strings, so the comparison is on the id's string form.
        Assert.Contains(jobs, j => (string)j["id"] == jobId.ToString());
        Assert.Equal((string)jobs.Single(j => (string)j["id"] == jobId.ToString())["name"], (string)job["name"]);
        // Payload declares Customer as a text input and Total as an output, which the schema gives
        // as a string input property and an output property.
        Assert.Equal("string", (string)schema["inputs"]["properties"]["Customer"]["type"]);
        Assert.NotNull(schema["outputs"]["properties"]["Total"]);

        var callback = fixture.ServersAddress + "nwc/" + jobId;
        var start = new HttpRequestMessage(HttpMethod.Post, $"/api/jobs/{jobId}/start") { Content = Botflows.Json(new JObject { ["Customer"] = "Initech" }) };
        // The Callbackurl and x-ntx-correlation-id headers are expected back on the instance as
        // NwcCallbackUri and NwcCorrelationId, with Originator "NWC".
        start.Headers.Add("Callbackurl", callback);
        start.Headers.Add("x-ntx-correlation-id", "queued");
        Assert.Equal(HttpStatusCode.Accepted, (await admin.SendAsync(start)).StatusCode);
        var instance = await PublishedJobBotflows.WaitForInstanceAsync(fixture, jobId);
        Assert.Equal(("NWC", callback, "queued"), (instance.Originator, instance.NwcCallbackUri, instance.NwcCorrelationId));
        // The inputs endpoint answers a JSON string that itself holds the object, hence the two
        // parses.
        var inputs = JObject.Parse((string)JToken.Parse(await admin.GetStringAsync($"/api/jobinstances/{instance.Id}/inputs")));
        Assert.Equal("Initech", (string)inputs["Customer"]);

        // The queued instance, terminated, sends its finish report to the callback.
        Assert.True((await admin.PostAsync($"/api/instances/{instance.Id}/terminate", null)).IsSuccessStatusCode);
        // Only the request that carried the correlation id "queued" is picked, and its path must
        // be the per-job callback path.
        var received = JArray.Parse(await new HttpClient().GetStringAsync(fixture.ServersAddress + "nwc/received"));
        Assert.Equal("/nwc/" + jobId, (string)received.Single(r => (string)r["correlationId"] == "queued")["path"]);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/jobs/999999/schema")).StatusCode);
    }
}
