/*
 * Runs botflows end to end against a PlayedBot connected through its client and drives them
 * through the admin HTTP API. Each check looks at both sides: the messages the bot recorded in
 * Work, and what the server stored and reports for the instance. Every test follows the same
 * order. It connects a bot of a given version, creates a published job-botflow bound to that bot's
 * id, and then posts a run or a control request. The class fixture is shared by all three tests,
 * and each test closes its bot's connection at the end.
 */
using System.Net;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Bots.Tests;

public class WorkTests : IClassFixture<BotHostFixture>
{
    private readonly BotHostFixture fixture;
    private readonly HttpClient admin;

    public WorkTests(BotHostFixture fixture)
    {
        this.fixture = fixture;
        fixture.SetFullLicence();
        admin = fixture.Client();
    }

    /// <summary>
    /// Starts the bot's connection and waits until the fixture's bot list holds exactly one entry.
    /// The id is then read from index 0, so the connected bot must be the only one listed.
    /// </summary>
    private async Task<(PlayedBot Bot, int BotId)> Connect(string version)
    {
        var bot = new PlayedBot(fixture.NewBot(version));
        await bot.Client.StartConnection();
        await BotHostFixture.Until(async () => (await fixture.Bots()).Count == 1);
        return (bot, (int)(await fixture.Bots())[0]["id"]);
    }

    [Fact]
    public async Task Run_IsDispatchedToTheBot_OneWorkItemPerRecord_AndEndsWithTheCounts()
    {
        // A bot before 17.6.2 gets the botflow and the input variables in the messages.
        var (bot, botId) = await Connect("17.0.0");
        // PlayedBot reports a record containing "skip" as skipped, so the middle record ends
        // Terminated while the other two complete.
        var jobId = await Botflows.CreatePublished(admin, "Names", new[] { botId }, "alpha", "skip beta", "gamma");

        var run = await Botflows.Read(await admin.PostAsync($"api/jobbotflows/{jobId}/run", Botflows.Json(new JObject { ["Customer"] = "Globex" })));
        var instanceId = (int)run["instanceId"];

        // Stays null until the first poll; the wait ends once the instance carries a
        // dateCompleted.
        JObject instance = null;
        await BotHostFixture.Until(async () =>
        {
            instance = JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}?hasDataset=true"));
            return (string)instance["dateCompleted"] != null;
        });
        Assert.Equal("Completed", (string)instance["status"]);
        // One terminated item comes from "skip beta". No record contains "error", so nothing
        // fails.
        Assert.Equal(1, (int)instance["terminatedCount"]);
        Assert.Equal(0, (int)instance["failedCount"]);
        // Work leaves out the status checks, so the list is exactly the run's stages, with one
        // WorkItem per record.
        Assert.Equal(new[] { "PreTask", "WorkItem", "WorkItem", "WorkItem", "PostTask" }, bot.Work);
        // The input variables reach the bot under their own field names.
        Assert.Equal("Globex", bot.PreTask.InputVariables.Single(v => v.Name == "Customer").Value());
        var activities = JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}/activities?page=1&pageSize=10&sortField=recordNumber&sortDirection=asc&getOnlyCurrentPage=true"));
        // Sorted by record number, the statuses line up with the three records in the order they
        // were created.
        Assert.Equal(new[] { "Completed", "Terminated", "Completed" }, activities["activities"].Select(a => (string)a["status"]));
        Assert.Equal("Completed", (string)JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}/detail?hasDataset=true"))["status"]);
        Assert.Contains("skip beta", await admin.GetStringAsync($"api/instances/{instanceId}/input"));
        Assert.Contains("gamma,3,True", await admin.GetStringAsync($"api/instances/{instanceId}/output"));
        Assert.Single(JArray.Parse(await admin.GetStringAsync("api/instances")));
        var page = JObject.Parse(await admin.GetStringAsync("api/instances/get-pages?page=1&pageSize=10&sortField=name&sortDirection=asc&getOnlyCurrentPage=true"));
        // SelectToken throws if the recursive path matches more than one token, so this also
        // checks that the page lists a single id.
        Assert.Equal(instanceId, (int)page.SelectToken("$..id"));
        // The Total of 3 is the output variable that PlayedBot's post-task sends, stored as a Lng.
        await fixture.Db(db => Assert.Equal("3", db.OutputVariables.Single(v => v.JobInstanceId == instanceId && v.Name == "Total").GetValue().ToString()));
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("api/instances/9999/detail")).StatusCode);
        await bot.Client.CloseConnection();
    }

    [Fact]
    public async Task PauseResumeTerminate_ReachTheBot_AndAPausedInstanceIsNotPausedTwice()
    {
        // A bot after 17.6.2 gets ids only; it takes the pre-task and holds there.
        var (bot, botId) = await Connect("18.1.0");
        // Set before the run. The pre-task handler still records PreTask and its event, but sends
        // no replies, so the instance stays in its pre-task.
        bot.Working = false;
        var jobId = await Botflows.CreatePublished(admin, "Held", new[] { botId });
        var instanceId = (int)(await Botflows.Read(await admin.PostAsync($"api/jobbotflows/{jobId}/run", Botflows.Json(new JObject()))))["instanceId"];
        await BotHostFixture.Until(() => Task.FromResult(bot.Received.Contains("PreTask")));
        Assert.Equal(instanceId, bot.PreTask.JobInstanceId);

        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{instanceId}/pause", null)).StatusCode);
        // The second pause is refused because the instance is already paused.
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PostAsync($"api/instances/{instanceId}/pause", null)).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{instanceId}/resume", null)).StatusCode);
        Assert.Equal("Running", (string)JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}?hasDataset=false"))["status"]);
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{instanceId}/pause", null)).StatusCode);
        // Terminating a paused instance is allowed, and the bot receives it as a Cancel.
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{instanceId}/terminate", null)).StatusCode);

        await BotHostFixture.Until(() => Task.FromResult(bot.Received.Contains("Cancel")));
        // Each accepted control request reaches the bot in order. The refused second pause sends
        // nothing.
        Assert.Equal(new[] { "PreTask", "Pause", "Continue", "Pause", "Cancel" }, bot.Work);
        var instance = JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}?hasDataset=false"));
        Assert.Equal("Terminated", (string)instance["status"]);
        await bot.Client.CloseConnection();
    }

    [Fact]
    public async Task Run_WithNoBotEnabled_IsRefused()
    {
        var (bot, botId) = await Connect("18.1.0");
        var jobId = await Botflows.CreatePublished(admin, "NoBot", new[] { botId });
        // Disables the job-botflow's only bot.
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsync($"api/bots/{botId}/enable?enabled=false", null)).StatusCode);

        // Its last bot disabled, the job-botflow is no longer published.
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PostAsync($"api/jobbotflows/{jobId}/run", Botflows.Json(new JObject()))).StatusCode);
        Assert.Empty(JArray.Parse(await admin.GetStringAsync("api/jobbotflows/get-running-instances/" + jobId)));
        // Re-enables the bot before closing, so the bot's record is left enabled.
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsync($"api/bots/{botId}/enable?enabled=true", null)).StatusCode);
        await bot.Client.CloseConnection();
    }
}
