/*
 * Exercises the /api/botflows endpoints over HTTP against the shared licensed host: one upload,
 * list, get, metadata and update round trip, the refusal codes, and the runData call that is
 * forwarded to the licence API. The Botflows helpers build the gzipped payloads and check the
 * answers. Every test in the class shares one host and database, so each uploads under its own
 * botflow name.
 */
using System.Net;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Licensed.Tests;

public class BotflowsTests : IClassFixture<LicensedHostFixture>
{
    private readonly LicensedHostFixture fixture;

    public BotflowsTests(LicensedHostFixture fixture) => this.fixture = fixture;

    [Fact]
    public async Task Upload_List_Get_Metadata_Update()
    {
        var admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
        var id = await Botflows.Upload(admin, "Invoices");

        var list = JObject.Parse(await admin.GetStringAsync("/api/botflows"));
        Assert.Contains(list["botflows"], b => (int)b["botflowId"] == id);

        var content = await admin.GetStringAsync($"/api/botflows/{id}");
        // The test relies on Payload() producing the same base64 Botflow string each time it is
        // called, so the stored content must contain a freshly built one verbatim.
        Assert.Contains(Botflows.Payload()["Botflow"].ToString(), content);

        // Metadata is looked up by botflow name, not by id, and must resolve to the id just
        // uploaded.
        var metadata = JObject.Parse(await admin.GetStringAsync("/api/botflows/Invoices/metadata"));
        Assert.Equal(id, (int)metadata["botflowId"]);

        // The update merges a top-level Note member beside Botflow, so the following get finds
        // "v2" only if extra members are stored with the content.
        var update = await admin.PutAsync($"/api/botflows/{id}?versionComment=second", Botflows.Json(Botflows.Payload(new JObject { ["Note"] = "v2" })));
        Assert.Equal(HttpStatusCode.NoContent, update.StatusCode);
        Assert.Contains("v2", await admin.GetStringAsync($"/api/botflows/{id}"));
    }

    [Fact]
    public async Task Mistakes_DuplicateName_UnknownId_UserWithoutRole()
    {
        var admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
        await Botflows.Upload(admin, "Twice");

        // The first upload of Twice already passed Upload's success assertion, so posting the same
        // name again must answer 409.
        Assert.Equal(HttpStatusCode.Conflict, (await admin.PostAsync("/api/botflows/Twice", Botflows.Json(Botflows.Payload()))).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/botflows/99999")).StatusCode);
        // RPADEV\nobody is never added as a user by these tests, so even listing botflows is
        // refused with 403.
        Assert.Equal(HttpStatusCode.Forbidden, (await fixture.CreateClient(@"RPADEV\nobody").GetAsync("/api/botflows")).StatusCode);
    }

    [Fact]
    public async Task RunData_FromAnyoneSignedIn_ReachesTheLicenceServer_WhoseRefusalIsAnswered()
    {
        // Unlike the other endpoints, runData takes a caller with no role, and botflowId 0 with
        // only a file name is enough for it to be forwarded.
        var response = await fixture.CreateClient(@"RPADEV\nobody").PostAsync("/api/botflows/runData", Botflows.Json(new { botflowId = 0, botflowFileName = "Invoices" }));

        Assert.Equal(HttpStatusCode.Accepted, response.StatusCode);
        // Accepted(string) puts the licence server's answer in the Location header.
        Assert.Contains("Forbidden", response.Headers.Location.OriginalString);
        // The outside servers log each request they receive; the test needs one whose path ends
        // with the botflow-runs licence route, showing runData called it before answering 202.
        var received = JArray.Parse(await new HttpClient().GetStringAsync(fixture.ServersAddress + "licence/received"));
        Assert.Contains(received, r => ((string)r["path"]).EndsWith("api/license/botflowruns"));
    }
}
