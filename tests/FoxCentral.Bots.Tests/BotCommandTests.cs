/*
 * Drives a bot client, wrapped in PlayedBot, through a failing work item, a reset, the periodic
 * status check and a restart broadcast, and checks that the installer download reports the licence
 * server's refusal. Both tests share the class fixture's host. The constructor sets the full
 * licence before creating the admin client. Hub work finishes after its replies, so every change
 * the bot or the host makes is awaited by polling with BotHostFixture.Until rather than asserted
 * at once.
 */
using System.Net;
using FoxCentral.Web.SignalR;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Bots.Tests;

public class BotCommandTests : IClassFixture<BotHostFixture>
{
    private readonly BotHostFixture fixture;
    private readonly HttpClient admin;

    public BotCommandTests(BotHostFixture fixture)
    {
        this.fixture = fixture;
        fixture.SetFullLicence();
        admin = fixture.Client();
    }

    [Fact]
    public async Task ErroredBot_IsReset_ThenAnswersStatusChecksAndHearsOfARestart()
    {
        var bot = new PlayedBot(fixture.NewBot());
        await bot.Client.StartConnection();
        await BotHostFixture.Until(async () => (await fixture.Bots()).Count == 1);
        // The only bot's id: the wait above holds until api/bots lists exactly one.
        var botId = (int)(await fixture.Bots())[0]["id"];
        var jobId = await Botflows.CreatePublished(admin, "Failing", new[] { botId }, "error one");
        // Running the job answers the new instance's id, which the activities query below reads.
        var instanceId = (int)(await Botflows.Read(await admin.PostAsync($"api/jobbotflows/{jobId}/run", Botflows.Json(new JObject()))))["instanceId"];

        // The errored work item leaves the bot in need of a reset.
        await BotHostFixture.Until(async () => (string)(await fixture.Bots())[0]["status"] == "Needs attention");
        var activities = JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}/activities?page=1&pageSize=10&sortField=recordNumber&sortDirection=asc&getOnlyCurrentPage=true"));
        Assert.Equal("Failed", (string)activities.SelectToken("activities[0].status"));
        Assert.StartsWith("failed on error one", (string)activities.SelectToken("activities[0].message"));

        Assert.Equal(HttpStatusCode.Accepted, (await admin.PostAsync($"api/bots/{botId}/reset", null)).StatusCode);
        // 9999 stands for an id with no bot, so the reset answers NotFound instead of Accepted.
        Assert.Equal(HttpStatusCode.NotFound, (await admin.PostAsync("api/bots/9999/reset", null)).StatusCode);
        // Accepted means the reset is sent to the bot later, so the test waits for the bot to
        // receive ResetCompleted and then for the status to return to Ready.
        await BotHostFixture.Until(() => Task.FromResult(bot.Received.Contains("ResetCompleted")));
        await BotHostFixture.Until(async () => (string)(await fixture.Bots())[0]["status"] == "Ready");

        // The status check service asks the connected bot, which answers.
        await BotHostFixture.Until(() => Task.FromResult(bot.Received.Contains("StatusUpdateEmitted")));

        // A restart (as a licence change makes) tells the bots where RPA Central comes back.
        await fixture.Host.Services.GetRequiredService<IBotConnectionLookupService>().BroadcastRestartInitiatedEvent("https://127.0.0.1:5443");
        await BotHostFixture.Until(() => Task.FromResult(bot.Received.Contains("Restart https://127.0.0.1:5443")));
        // The activity above failed on purpose, but none of the messages the bot received may
        // mention a failure.
        Assert.DoesNotContain(bot.Received, m => m.Contains("failed"));
        await bot.Client.CloseConnection();
    }

    [Fact]
    public async Task Download_AsksTheLicenceServerForTheInstaller_WhichRefuses()
    {
        var response = await admin.GetAsync("api/bots/download");

        // The refusal escapes the download as a server error.
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode);
        Assert.Contains("LicenseActivationException", await response.Content.ReadAsStringAsync());
        // A fresh client reads the list of requests the licence server received, at
        // fixture.ServersAddress.
        var asked = await new HttpClient().GetStringAsync(fixture.ServersAddress + "licence/received");
        // The download request went to the version map path, which is what the licence server
        // refused.
        Assert.Contains("/api/rpaversionmap/RPAC/", asked);
    }
}
