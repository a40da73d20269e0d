/*
 * Starts job-botflows from outside, with a callback URL and a correlation id, and checks the
 * report that reaches the callback receiver. It also checks that a refused report is sent again,
 * that terminating a running job sends a termination report, and that a due schedule is
 * dispatched. Start sends each external start. Received reads back what the fixture's servers
 * recorded, matched by correlation id or path. Every test connects its own bot, waits for it to be
 * listed, and closes it at the end.
 */
using System.Net;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Bots.Tests;

public class ExternalStartTests : IClassFixture<BotHostFixture>
{
    private readonly BotHostFixture fixture;
    private readonly HttpClient admin;

    public ExternalStartTests(BotHostFixture fixture)
    {
        this.fixture = fixture;
        fixture.SetFullLicence();
        admin = fixture.Client();
    }

    /// <summary>
    /// Posts a Customer input with the Callbackurl header pointing under fixture.ServersAddress at
    /// callback, and the correlation id that marks which recorded report belongs to this start.
    /// Accepted is the only answer the tests allow.
    /// </summary>
    private async Task Start(int jobId, string callback, string correlationId)
    {
        var start = new HttpRequestMessage(HttpMethod.Post, $"api/jobs/{jobId}/start") { Content = Botflows.Json(new JObject { ["Customer"] = "Initech" }) };
        start.Headers.Add("Callbackurl", fixture.ServersAddress + callback);
        start.Headers.Add("x-ntx-correlation-id", correlationId);
        Assert.Equal(HttpStatusCode.Accepted, (await admin.SendAsync(start)).StatusCode);
    }

    /// <summary>
    /// Reads one of the request lists kept by the fixture's servers, such as nwc/received or
    /// licence/received.
    /// </summary>
    private async Task<JArray> Received(string list) => JArray.Parse(await new HttpClient().GetStringAsync(fixture.ServersAddress + list));

    [Fact]
    public async Task ExternalStart_RunsOnTheBot_AndTheResultReachesTheCallback_RetriedWhereItFails()
    {
        var bot = new PlayedBot(fixture.NewBot());
        await bot.Client.StartConnection();
        await BotHostFixture.Until(async () => (await fixture.Bots()).Count == 1);
        var jobId = await Botflows.CreatePublished(admin, "External", new[] { (int)(await fixture.Bots())[0]["id"] });

        await Start(jobId, "nwc/" + jobId, "done");
        await BotHostFixture.Until(async () => (await Received("nwc/received")).Any(r => (string)r["correlationId"] == "done"));
        var report = (string)(await Received("nwc/received")).Single(r => (string)r["correlationId"] == "done")["body"];
        // The report body is a JSON object whose Total must be 3.
        Assert.Equal(3, (int)JObject.Parse(report)["Total"]);

        // A receiver that refuses gets the report again from the retry service.
        await Start(jobId, "refusing/" + jobId, "again");
        // Requests to the refusing receiver are recorded under licence/received. At least two of
        // them show that the retry service, running every second in this fixture, sent the report
        // again.
        await BotHostFixture.Until(async () => (await Received("licence/received")).Count(r => (string)r["path"] == "/refusing/" + jobId) >= 2);
        // With work items filtered out, the two runs show as PreTask then PostTask each, in order.
        Assert.Equal(new[] { "PreTask", "PostTask", "PreTask", "PostTask" }, bot.Work.Where(m => m != "WorkItem"));
        await bot.Client.CloseConnection();
    }

    [Fact]
    public async Task ExternalStart_TerminatedWhileItRuns_SendsTheTerminationReport()
    {
        var bot = new PlayedBot(fixture.NewBot()) { Working = false };
        await bot.Client.StartConnection();
        await BotHostFixture.Until(async () => (await fixture.Bots()).Count == 1);
        var jobId = await Botflows.CreatePublished(admin, "Terminated", new[] { (int)(await fixture.Bots())[0]["id"] });

        await Start(jobId, "nwc/" + jobId, "terminated");
        await BotHostFixture.Until(() => Task.FromResult(bot.Received.Contains("PreTask")));
        // The terminate call uses the instance id the bot received in its PreTask.
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{bot.PreTask.JobInstanceId}/terminate", null)).StatusCode);
        await BotHostFixture.Until(async () => (await Received("nwc/received")).Any(r => (string)r["correlationId"] == "terminated"));
        var report = (string)(await Received("nwc/received")).Single(r => (string)r["correlationId"] == "terminated")["body"];
        // The termination report names the same instance id.
        Assert.Contains($"Job instance {bot.PreTask.JobInstanceId} was terminated early due to user action", report);
        await bot.Client.CloseConnection();
    }

    [Fact]
    public async Task DueSchedule_IsDispatchedToTheBot()
    {
        var bot = new PlayedBot(fixture.NewBot());
        await bot.Client.StartConnection();
        await BotHostFixture.Until(async () => (await fixture.Bots()).Count == 1);
        var jobId = await Botflows.CreatePublished(admin, "Scheduled", new[] { (int)(await fixture.Bots())[0]["id"] }, withInput: false);

        var schedule = new JObject { ["startDate"] = DateTimeOffset.UtcNow.AddHours(1), ["isRecurring"] = false, ["timeZoneId"] = "UTC" };
        // The schedule is first added an hour ahead, and its returned id is kept so that the
        // update below changes that same schedule.
        schedule["id"] = (await Botflows.Read(await admin.PostAsync($"api/jobbotflows/{jobId}/add-schedule", Botflows.Json(schedule))))["id"];
        // Moving the start to two seconds from now makes the schedule fall due while the test
        // waits.
        schedule["startDate"] = DateTimeOffset.UtcNow.AddSeconds(2);
        await Botflows.Read(await admin.PutAsync($"api/jobbotflows/{jobId}/update-schedule", Botflows.Json(schedule)));

        // Waits until an instance named Scheduled has completed, then checks that the bot received
        // its PostTask.
        await BotHostFixture.Until(async () => JArray.Parse(await admin.GetStringAsync("api/instances")).Any(i => (string)i["name"] == "Scheduled" && (string)i["status"] == "Completed"));
        Assert.Contains("PostTask", bot.Work);
        await bot.Client.CloseConnection();
    }
}
