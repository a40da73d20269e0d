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
    }
}
