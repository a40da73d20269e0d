/*
 * Exercises the unlicensed host that RpaCentralHostFixture starts by default, with each request
 * signed in through Basic credentials. It checks the ping and licence endpoints, how the current
 * user is resolved for the root admin and for a user nobody has added, the challenge sent when no
 * credentials are given, and that starting a second host on the same database keeps a single root
 * admin.
 */
using System.Net;
using Newtonsoft.Json.Linq;
using Xunit;

namespace FoxCentral.Host.Tests;

public class UnlicensedHostTests : IClassFixture<RpaCentralHostFixture>
{
    private readonly RpaCentralHostFixture fixture;

    public UnlicensedHostTests(RpaCentralHostFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public async Task Ping_NoLicence_AndCurrentUser_ForRootAdminAndUnknownUser()
    {
        var admin = fixture.CreateClient(RpaCentralHostFixture.AdminUser);

        var ping = await admin.GetAsync("/api/ping");
        Assert.Equal(HttpStatusCode.OK, ping.StatusCode);
        Assert.Equal("1.0.0", (string)JObject.Parse(await ping.Content.ReadAsStringAsync())["version"]);

        // Without a licence the licence endpoint answers NotFound.
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/license")).StatusCode);

        var root = JObject.Parse(await admin.GetStringAsync("/api/users/currentuser"));
        Assert.Equal(RpaCentralHostFixture.AdminUser, (string)root["username"]);
        Assert.True((bool)root["isValid"]);
        Assert.Equal(1, (int)root["role"]);
        Assert.Equal("Ada", (string)root["firstName"]);

        // A user in the same domain who has not been added is still answered, but marked as not
        // valid.
        var unknown = JObject.Parse(await fixture.CreateClient(@"RPADEV\nobody").GetStringAsync("/api/users/currentuser"));
        Assert.False((bool)unknown["isValid"]);
    }

    [Fact]
    public async Task RequestWithoutCredentials_IsChallenged()
    {
        // With a null user, CreateClient sets no Authorization header, so the response carries a
        // Basic challenge.
        var response = await fixture.CreateClient(null).GetAsync("/api/ping");

        Assert.Equal(HttpStatusCode.Unauthorized, response.StatusCode);
        Assert.Equal("Basic", response.Headers.WwwAuthenticate.Single().Scheme);
    }

    [Fact]
    public async Task SecondStart_OnTheSameDatabase_KeepsOneRootAdmin()
    {
        // Builds a second host on the fixture's database. It is added to the fixture's host list,
        // so DisposeAsync stops it too.
        var second = await fixture.StartHostAsync();
        var client = fixture.CreateClient(RpaCentralHostFixture.AdminUser, second);

        Assert.Equal(HttpStatusCode.OK, (await client.GetAsync("/api/ping")).StatusCode);
        var root = JObject.Parse(await client.GetStringAsync("/api/users/currentuser"));
        // The second start still finds the root admin as id 1 with role 1, so no second admin was
        // created.
        Assert.Equal(1, (int)root["id"]);
        Assert.Equal(1, (int)root["role"]);
    }
}
