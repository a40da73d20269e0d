/*
 * Covers the job-botflow lifecycle and its access rules through /api/jobbotflows: creation from a
 * saved botflow, renaming, bots, permissions, variables, dataset checks, publishing, concurrency
 * and deletion. It then shows how the all-designers and all-participants flags admit users by
 * role, and ends with the error codes. The static constructor points RPA_DIRECTORY_FILE at a
 * directory copy that holds dora and otto, so AddUserAsync can register them. All tests share one
 * host and database, so each creates job-botflows under its own names.
 */
using System.Net;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Licensed.Tests;

public class JobBotflowsTests : IClassFixture<LicensedHostFixture>
{
    private readonly LicensedHostFixture fixture;

    /// <summary>
    /// Both users get the surname Test, and their account names match the RPADEV\ logins the tests
    /// use.
    /// </summary>
    static JobBotflowsTests() =>
        LicensedHostFixture.UseDirectoryWith(new[] { "dora", "otto" }.Select(name => new JObject { ["SamAccountName"] = name, ["GivenName"] = name, ["Surname"] = "Test" }).ToArray());

    public JobBotflowsTests(LicensedHostFixture fixture) => this.fixture = fixture;

    /// <summary>
    /// For the endpoints whose answer is judged by status alone; the body is not read.
    /// </summary>
    private static async Task<HttpStatusCode> Put(HttpClient client, string path, object body) =>
        (await client.PutAsync(path, Botflows.Json(body))).StatusCode;

    [Fact]
    public async Task CreateFromABotflow_Edit_Publish_Permissions_Variables_Dataset_Delete()
    {
        var admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
        var schema = new JObject
        {
            ["DataSetSchema"] = new JObject
            {
                ["SourceType"] = 201,
                ["FieldDefinitions"] = new JArray(new JObject { ["Name"] = "Id", ["Type"] = 3, ["Length"] = 10, ["Enabled"] = true, ["Added"] = false })
            }
        };
        // 400 repetitions of the six-character "steps " make 2400 characters, which pushes the
        // stored content past the 2000-byte mark that the list uses for hasSteps.
        schema["Notes"] = string.Concat(Enumerable.Repeat("steps ", 400));
        // Payload merges the dataset schema and Notes as top-level members beside the zipped
        // Botflow.
        var (id, _) = await Botflows.CreateJobBotflow(admin, "Payroll", Botflows.Payload(schema));

        // The list counts a botflow whose stored content is over 2000 bytes as having steps.
        Assert.True((bool)JArray.Parse(await admin.GetStringAsync("/api/jobbotflows")).Single(j => (int)j["id"] == id)["hasSteps"]);
        Assert.Equal("Payroll", (string)JObject.Parse(await admin.GetStringAsync($"/api/jobbotflows/{id}"))["name"]);
        Assert.Equal(HttpStatusCode.NoContent, await Put(admin, "/api/jobbotflows/update-name", new { id, name = "Payroll monthly" }));
        Assert.Equal(HttpStatusCode.NoContent, await Put(admin, "/api/jobbotflows/update-description", new { id, description = "pays" }));
        // The bot is written straight to the database; publishing later needs an enabled bot
        // assigned to the job-botflow.
        var bot = Botflows.AddEnabledBot(fixture.Host, "Payroll-bot");
        Assert.Equal(HttpStatusCode.OK, await Put(admin, "/api/jobbotflows/update-botflow-bots", new { botflowId = id, botIds = new[] { bot } }));
        Assert.Equal(HttpStatusCode.OK, await Put(admin, $"/api/jobbotflows/{id}/update-manual-start", new { }));

        // User id 1 is expected to be the admin, since the permission info below reads back the
        // admin's username as the single assigned user.
        Assert.Equal(HttpStatusCode.OK, await Put(admin, "/api/jobbotflows/assign-users", new { id, allDesignersAllowed = true, userIds = new[] { 1 } }));
        var permissions = JObject.Parse(await admin.GetStringAsync($"/api/jobbotflows/get-permission-info/{id}"));
        Assert.True((bool)permissions["allDesignersAllowed"]);
        Assert.Equal(LicensedHostFixture.AdminUser, (string)permissions["assignedUsers"].Single()["username"]);

        // Customer is the only input, because Total is output-only, so Single succeeds.
        var input = JArray.Parse(await admin.GetStringAsync($"/api/jobbotflows/{id}/get-input-variables")).Single();
        Assert.Equal("Customer", (string)input["name"]);
        var metadata = JObject.Parse(await admin.GetStringAsync("/api/jobbotflows/get-metadata"))["botflows"].Single(b => (int)b["id"] == id);
        // variableCount 2 counts both of Payload's variables and taskCount 1 its single task; the
        // name reflects the rename above.
        Assert.Equal(("Payroll monthly", 2, 1), ((string)metadata["name"], (int)metadata["variableCount"], (int)metadata["taskCount"]));

        // The CSV is checked against the botflow's dataset schema through NorroVex.
        var csv = Path.Combine(Directory.CreateTempSubdirectory("rpac-dataset").FullName, "ids.csv");
        // A header of Name, where the schema defines only Id, is refused with 400.
        File.WriteAllText(csv, "Name\nAda\n");
        var wrongColumns = await admin.PutAsync("/api/jobbotflows/update-datasetfilepath", Botflows.Json(new { id, datasetFilePath = csv }));
        Assert.Equal(HttpStatusCode.BadRequest, wrongColumns.StatusCode);
        Assert.Contains("must match the dataset", await wrongColumns.Content.ReadAsStringAsync());
        // The header now matches the schema's single field Id, followed by two data rows.
        File.WriteAllText(csv, "Id\n1\n2\n");
        Assert.Equal(HttpStatusCode.NoContent, await Put(admin, "/api/jobbotflows/update-datasetfilepath", new { id, datasetFilePath = csv }));

        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"/api/jobbotflows/{id}/publish?published=true", null)).StatusCode);
        // An empty botflowError means the published job-botflow is ready to run; once the dataset
        // file is deleted the same call reports a configuration error, so the file is checked on
        // each call.
        Assert.Equal("", (string)JObject.Parse(await admin.GetStringAsync($"/api/jobbotflows/check-botflow/{id}"))["botflowError"]);
        File.Delete(csv);
        Assert.Equal("Error with configuration", (string)JObject.Parse(await admin.GetStringAsync($"/api/jobbotflows/check-botflow/{id}"))["botflowError"]);

        Assert.Equal(HttpStatusCode.OK, await Put(admin, "/api/jobbotflows/update-allow-concurrent-instances", new { botflowId = id, allowConcurrentInstances = true }));
        var detail = JObject.Parse(await admin.GetStringAsync($"/api/jobbotflows/{id}/detail"));
        Assert.True((bool)detail["isPublished"]);
        Assert.True((bool)detail["allowMultipleBotflowInstances"]);

        // Delete answers 204, and the job-botflow then disappears from the list.
        Assert.Equal(HttpStatusCode.NoContent, (await admin.DeleteAsync($"/api/jobbotflows/{id}")).StatusCode);
        Assert.DoesNotContain(JArray.Parse(await admin.GetStringAsync("/api/jobbotflows")), j => (int)j["id"] == id);
    }

    [Fact]
    public async Task OpenedToAllDesigners_ThenToAllParticipants_AdmitsThatRoleOnly()
    {
        var admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
        // dora is a Designer and otto a Participant; only dora's id is kept, for the assignment at
        // the end.
        var doraId = await fixture.AddUserAsync("dora", FoxCentral.Domain.UserRole.Designer);
        await fixture.AddUserAsync("otto", FoxCentral.Domain.UserRole.Participant);
        var (id, projectId) = await Botflows.CreateJobBotflow(admin, "Open to a role");
        var (dora, otto) = (fixture.CreateClient(@"RPADEV\dora"), fixture.CreateClient(@"RPADEV\otto"));
        // Listed, the job-botflow, its botflow content.
        async Task<(bool, HttpStatusCode, HttpStatusCode)> Access(HttpClient user) => (
            JArray.Parse(await user.GetStringAsync("/api/jobbotflows")).Any(j => (int)j["id"] == id),
            (await user.GetAsync($"/api/jobbotflows/{id}")).StatusCode,
            (await user.GetAsync($"/api/botflows/{projectId}")).StatusCode);
        // Admitted means listed, with 200 for both the job-botflow and its botflow content;
        // refused means not listed, with 403 for both.
        var (admitted, refused) = ((true, HttpStatusCode.OK, HttpStatusCode.OK), (false, HttpStatusCode.Forbidden, HttpStatusCode.Forbidden));

        // With no users assigned, allDesignersAllowed lets designers in and keeps participants
        // out.
        Assert.Equal(HttpStatusCode.OK, await Put(admin, "/api/jobbotflows/assign-users", new { id, allDesignersAllowed = true, userIds = Array.Empty<int>() }));
        Assert.Equal(admitted, await Access(dora));
        Assert.Equal(refused, await Access(otto));
        // The flags are replaced, not added to: this request leaves allDesignersAllowed out, which
        // turns it off, so dora is refused afterwards.
        Assert.Equal(HttpStatusCode.OK, await Put(admin, "/api/jobbotflows/assign-users", new { id, allParticipantsAllowed = true, userIds = Array.Empty<int>() }));
        Assert.Equal(refused, await Access(dora));
        Assert.Equal(admitted, await Access(otto));
        // An assigned user gets in whatever the flags.
        Assert.Equal(HttpStatusCode.OK, await Put(admin, "/api/jobbotflows/assign-users", new { id, allParticipantsAllowed = true, userIds = new[] { doraId } }));
        Assert.Equal(admitted, await Access(dora));
    }

    [Fact]
    public async Task Mistakes_DuplicateName_UnknownId_UserWithoutRole()
    {
        var admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
        var (taken, _) = await Botflows.CreateJobBotflow(admin, "Taken");

        // Job-botflow names are unique, so creating Taken a second time answers 409.
        var duplicate = await admin.PostAsync("/api/jobbotflows", Botflows.Json(new { name = "Taken" }));
        Assert.Equal(HttpStatusCode.Conflict, duplicate.StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/jobbotflows/99999")).StatusCode);
        // No enabled bot is assigned yet: publishing is refused.
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PostAsync($"/api/jobbotflows/{taken}/publish?published=true", null)).StatusCode);
        // A user with no role cannot create a job-botflow.
        Assert.Equal(HttpStatusCode.Forbidden, (await fixture.CreateClient(@"RPADEV\nobody").PostAsync("/api/jobbotflows", Botflows.Json(new { name = "x" }))).StatusCode);
    }
}
