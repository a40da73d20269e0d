using System.Net;

namespace FoxCentral.Licensed.Tests;

public class SmokeTests : IClassFixture<LicensedHostFixture>
{
    private readonly LicensedHostFixture fixture;

    public SmokeTests(LicensedHostFixture fixture) => this.fixture = fixture;

    [Fact]
    public async Task Admin_ListsBotflows_BehindTheLicenceCheck()
    {
        var response = await fixture.CreateClient(LicensedHostFixture.AdminUser).GetAsync("/api/botflows");

        Assert.Equal(HttpStatusCode.OK, response.StatusCode);
        Assert.Equal("Healthy", await fixture.CreateClient(LicensedHostFixture.AdminUser).GetStringAsync("/health"));
    }

    [Fact]
    public async Task WithoutTheTestsLicenceState_TheLicenceServersRefusalStandsInTheWay()
    {
        // A later start on the same keys and database, whose metadata the test doesn't set: the
        // check asks the licence stand-in, which refuses.
        var unlicensed = await fixture.StartHostAsync();

        Assert.Equal(527, (int)(await fixture.CreateClient(LicensedHostFixture.AdminUser, unlicensed).GetAsync("/api/botflows")).StatusCode);
    }
}
