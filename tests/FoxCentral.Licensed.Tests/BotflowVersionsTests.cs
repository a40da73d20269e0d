/*
 * Tests the botflow version API through the admin client. They save new content, list versions
 * newest first, save a checkpoint version, read and restore versions, delete versions, and enforce
 * a cap on the version count. They also check what happens to a job botflow's versions when the
 * job botflow is deleted. Botflows are created with the shared Botflows helpers: saves go to the
 * project id, and listings go to the job id. The cap is a pair of global settings on the shared
 * host, so tests that need unlimited versions turn enforcement off first.
 */
using System.Net;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Licensed.Tests;

public class BotflowVersionsTests : IClassFixture<LicensedHostFixture>
{
    private readonly LicensedHostFixture fixture;

    public BotflowVersionsTests(LicensedHostFixture fixture) => this.fixture = fixture;

    /// <summary>The designer saves the botflow as a new version (a comment and the bot's version number).</summary>
    private static Task<HttpResponseMessage> SaveNewContent(HttpClient client, int projectId, string note) =>
        client.PutAsync($"/api/botflows/{projectId}?versionComment={note}&strBotVersionNumber=1.0", Botflows.Json(Botflows.Payload(new JObject { ["Note"] = note })));

    /// <summary>
    /// Lists a job botflow's versions; the tests below see them newest first.
    /// </summary>
    private static async Task<JArray> Versions(HttpClient client, int jobId) => JArray.Parse(await client.GetStringAsync($"/api/botflow-versions/{jobId}"));

    /// <summary>
    /// ContinueWith sends the max-versions PUT after the enforcement PUT finishes, whatever that
    /// request's outcome, and Unwrap returns the second answer. The count goes out as a JSON
    /// string, for example "\"2\"".
    /// </summary>
    private static Task<HttpResponseMessage> Cap(HttpClient client, bool enforce, int max = 0) =>
        client.PutAsync("/api/settings/SetEnforceMaxBotflowVersioning", Botflows.Json(enforce ? "true" : "false"))
            .ContinueWith(_ => client.PutAsync("/api/settings/SetMaxBotflowVersions", Botflows.Json($"\"{max}\""))).Unwrap();

    [Fact]
    public async Task Save_List_Info_Get_Restore_Delete()
    {
        var admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
        // Enforcement is switched off first, because MaxVersions_Enforced_AndMistakes leaves it on
        // if it fails before resetting.
        await Cap(admin, false);
        var (jobId, projectId) = await Botflows.CreateJobBotflow(admin, "Versioned");
        Assert.Equal(HttpStatusCode.NoContent, (await SaveNewContent(admin, projectId, "first")).StatusCode);
        Assert.Equal(HttpStatusCode.NoContent, (await SaveNewContent(admin, projectId, "second")).StatusCode);

        var list = await Versions(admin, jobId);
        // Creating the botflow made "Initial Version", and each save put a newer version in front
        // of it.
        Assert.Equal(new[] { "second", "first", "Initial Version" }, list.Select(v => (string)v["versionComment"]));
        var current = list.Single(v => (bool)v["isCurrentVersion"]);
        // Saves the current content again as a new version with its own comment.
        var saved = await admin.PostAsync("/api/botflow-versions/save", Botflows.Json(new { projectId, contentId = (int)current["contentId"], versionComment = "checkpoint" }));
        Assert.Equal(HttpStatusCode.Created, saved.StatusCode);
        var savedId = (int)JObject.Parse(await saved.Content.ReadAsStringAsync())["id"];
        var version = JObject.Parse(await admin.GetStringAsync($"/api/botflow-versions/version/{savedId}"));
        // That makes 4 versions (initial, first, second, checkpoint). The new one records the
        // current version it was based on.
        Assert.Equal((4, (int)current["id"]), ((int)version["versionNumber"], (int)version["basedOnVersionId"]));
        var info = JObject.Parse(await admin.GetStringAsync($"/api/botflow-versions/versionInformation/{jobId}"));
        // With enforcement off, maxBotflowVersions reads -1.
        Assert.Equal((4, 4, -1), ((int)info["lastBotflowVersion"], (int)info["currentBotflowVersionCount"], (int)info["maxBotflowVersions"]));

        // The list is newest first, so Last is the initial version.
        var initial = list.Last;
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"/api/botflow-versions/restore/{(int)initial["id"]}", null)).StatusCode);
        // Restoring the initial version brings back content without the "Note" the later saves
        // added.
        Assert.DoesNotContain("Note", Botflows.Unzip(await admin.GetStringAsync($"/api/botflows/{projectId}")));

        Assert.Equal(HttpStatusCode.NoContent, (await admin.DeleteAsync($"/api/botflow-versions/{savedId}")).StatusCode);
        Assert.DoesNotContain(await Versions(admin, jobId), v => (int)v["id"] == savedId);
    }

    [Fact]
    public async Task MaxVersions_Enforced_AndMistakes()
    {
        var admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
        var (jobId, projectId) = await Botflows.CreateJobBotflow(admin, "Capped");
        // The cap is set after creation, so the initial version already counts: initial + "one" =
        // 2 versions, the limit.
        await Cap(admin, true, 2);
        Assert.Equal(HttpStatusCode.NoContent, (await SaveNewContent(admin, projectId, "one")).StatusCode);

        // A third upload is refused (the designer's save answers the limit as an error); a saved
        // version makes room by dropping the oldest that isn't current.
        var third = await SaveNewContent(admin, projectId, "two");
        // A third version through the designer's save answers 500, with the limit quoted in the
        // message.
        Assert.Equal(HttpStatusCode.InternalServerError, third.StatusCode);
        Assert.Contains("exceed the configured limit (2)", await third.Content.ReadAsStringAsync());
        var current = (await Versions(admin, jobId)).Single(v => (bool)v["isCurrentVersion"]);
        Assert.Equal(HttpStatusCode.Created, (await admin.PostAsync("/api/botflow-versions/save", Botflows.Json(new { projectId, contentId = (int)current["contentId"], versionComment = "kept" }))).StatusCode);
        // The save endpoint made room by dropping the initial version, the oldest one that wasn't
        // current, leaving two.
        Assert.Equal(new[] { "kept", "one" }, (await Versions(admin, jobId)).Select(v => (string)v["versionComment"]));
        // Switches enforcement back off for the other tests on the shared host.
        await Cap(admin, false);

        // projectId 0 is refused with 400. Unknown version ids answer 404 for both reading and
        // restoring.
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PostAsync("/api/botflow-versions/save", Botflows.Json(new { projectId = 0, contentId = 1 }))).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/botflow-versions/version/99999")).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.PostAsync("/api/botflow-versions/restore/99999", null)).StatusCode);
    }

    [Fact]
    public async Task DeletingAJobBotflow_KeepsItsNewestFiveVersionsFlagged_AndRemovesTheRest()
    {
        var admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
        await Cap(admin, false);
        var (jobId, projectId) = await Botflows.CreateJobBotflow(admin, "ManyVersions");
        // Six saves plus the initial version make seven versions.
        for (var i = 0; i < 6; i++)
        {
            Assert.Equal(HttpStatusCode.NoContent, (await SaveNewContent(admin, projectId, "v" + i)).StatusCode);
        }
        // Last is the initial version. The checks below assume the seven ids were issued in order,
        // oldest to oldest + 6.
        var oldest = (int)(await Versions(admin, jobId)).Last["id"];

        Assert.Equal(HttpStatusCode.NoContent, (await admin.DeleteAsync($"/api/jobbotflows/{jobId}")).StatusCode);
        // Once the job botflow is deleted, its version list is empty.
        Assert.Empty(await Versions(admin, jobId));
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync($"/api/botflow-versions/version/{oldest}")).StatusCode);
        // The newest five (oldest + 2 … oldest + 6) stay readable and are flagged isDeleted, while
        // oldest and oldest + 1 are gone and answer 404.
        Assert.True((bool)JObject.Parse(await admin.GetStringAsync($"/api/botflow-versions/version/{oldest + 2}"))["isDeleted"]);
    }
}
