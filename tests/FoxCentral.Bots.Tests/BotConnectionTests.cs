using System.Net;
using System.Net.Http.Json;
using System.Reflection;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web.SignalR;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Bots.Tests;

public class BotConnectionTests : IClassFixture<BotHostFixture>
{
    private readonly BotHostFixture fixture;

    public BotConnectionTests(BotHostFixture fixture)
    {
        this.fixture = fixture;
        fixture.SetFullLicence();
    }

    [Fact]
    public async Task Bot_Connects_IsRegisteredAndManaged()
    {
        var bot = await fixture.ConnectBot();
        await BotHostFixture.Until(async () => (await fixture.Bots()).Count == 1);
        var again = await fixture.ConnectBot();
        var client = fixture.Client();

        // The second connection takes the first one's place once the hub's work has run (the
        // bot is briefly not connected while its entry is swapped).
        await BotHostFixture.Until(async () => (string)(await fixture.Bots())[0]["status"] == "Ready");
        var bots = await fixture.Bots();
        var id = (int)Assert.Single(bots)["id"];
        Assert.Equal(BotHostFixture.BotUser, (string)bots[0]["userName"]);
        // The detail is the signed-in user's bot on that machine: the admin has none there.
        Assert.Equal(HttpStatusCode.NotFound, (await client.GetAsync("api/bots/detail?machineName=" + Environment.MachineName)).StatusCode);
        // Available bots are the signed-in user's ready ones.
        Assert.Empty(JArray.Parse(await client.GetStringAsync("api/bots/available")));
        // Role metrics and limits hold under the roles-model licence only (feature 10000 is 4),
        // whose totals the licence sync stores; the licence here is the test's own, through that
        // sync: none yet, then one developer seat and no attended one.
        Assert.Equal(HttpStatusCode.NotFound, (await client.GetAsync("api/bots/botrole/metrics")).StatusCode);
        var roles = new ProductKeyMetadata
        {
            EditionId = 300, DeveloperBotTotalLic = 1, AttendedBotTotalLic = 0, UnattendedBotTotalLic = 1,
            Edition = new EditionMetadata { EditionId = 300, EditionFeatures = new List<EditionFeatureMetadata> { new() { FeatureID = 10000, FeatureValue = "4" } } }
        };
        await (Task)typeof(ProductKeyMetadataManagerProvider).GetMethod("UpdateSettingsWithLicenseInfo", BindingFlags.Instance | BindingFlags.NonPublic)!
            .Invoke(fixture.Host.Services.GetRequiredService<IProductKeyMetadataAccessor>(), new object[] { roles })!;

        Assert.Equal(HttpStatusCode.OK, (await client.PutAsync($"api/bots/{id}/enable?enabled=false", null)).StatusCode);
        // A disabled bot connecting again is let in and stays disabled.
        var disabled = await fixture.ConnectBot();
        Assert.Equal("Disabled", (string)(await fixture.Bots())[0]["status"]);
        await disabled.CloseConnection();
        Assert.Equal(HttpStatusCode.OK, (await client.PutAsJsonAsync("api/bots", new { id, name = "Renamed", enabledFlag = true })).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await client.PutAsJsonAsync("api/bots/Botrole", new { id, botRole = 1 })).StatusCode);
        Assert.Equal(HttpStatusCode.BadRequest, (await client.PutAsJsonAsync("api/bots/Botrole", new { id, botRole = 2 })).StatusCode);
        var metrics = JObject.Parse(await client.GetStringAsync("api/bots/botrole/metrics"));
        Assert.Equal((1, 1, 0), ((int)metrics["developerBotTotalLicUsed"], (int)metrics["developerBotTotalLic"], (int)metrics["attendedBotTotalLic"]));
        Assert.Equal(HttpStatusCode.OK, (await client.PutAsJsonAsync("api/bots/grant-access", new { id, name = "Renamed", enabledFlag = true })).StatusCode);
        Assert.Equal("Renamed", (string)(await fixture.Bots())[0]["name"]);
        Assert.Equal(HttpStatusCode.BadRequest, (await client.PostAsJsonAsync("api/bots/validate-name", "Renamed")).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await client.PostAsJsonAsync("api/bots/validate-name", "Fresh")).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await client.GetAsync($"api/bots/{id}/get-jobbotflow-counts")).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await client.GetAsync("api/bots/9999/get-jobbotflow-counts")).StatusCode);

        await bot.CloseConnection();
        await again.CloseConnection();
        Assert.Equal(HttpStatusCode.BadRequest, (await client.DeleteAsync($"api/bots/{id}")).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await client.PutAsync($"api/bots/{id}/enable?enabled=false", null)).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await client.DeleteAsync($"api/bots/{id}")).StatusCode);
        Assert.Empty(JArray.Parse(await client.GetStringAsync("api/bots")));
        // The licence server was told of each change and refused; the changes stand.
        var refused = JArray.Parse(await new HttpClient().GetStringAsync(fixture.ServersAddress + "licence/received"));
        Assert.All(new[] { "/api/botrole/addbot", "/api/botrole/botname", "/api/botrole/removebot" },
            path => Assert.Contains(refused, r => ((string)r["path"]).StartsWith(path) && (int)r["status"] == 403));

        // A bot below the minimum version (Foxtrot without an assembly version says 0.0.0.0) is
        // registered but given no connection.
        var old = await fixture.ConnectBot("0.0.0.0");
        await BotHostFixture.Until(async () => (await fixture.Bots()).Count == 1);
        var upgrade = (await fixture.Bots())[0];
        Assert.Equal("Upgrade bot", (string)upgrade["status"]);
        Assert.DoesNotContain((int)upgrade["id"], fixture.Host.Services.GetRequiredService<IBotConnectionLookupService>().GetConnectedBotIds());
        await old.CloseConnection();
    }
}
