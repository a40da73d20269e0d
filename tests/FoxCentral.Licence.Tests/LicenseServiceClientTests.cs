using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Infrastructure.Strategies.Resilience.HttpClient;
using Microsoft.Extensions.Logging.Abstractions;

namespace FoxCentral.Licence.Tests;

public class LicenseServiceClientTests : IClassFixture<OutsideServersFixture>
{
    private readonly OutsideServersFixture servers;

    public LicenseServiceClientTests(OutsideServersFixture servers) => this.servers = servers;

    /// <summary>
    /// Each call builds a new client with its own HttpClient, so no state carries over between
    /// calls.
    /// </summary>
    private LicenseServiceClient Client() => new(
        new HttpClient(),
        new LicensingApiSettings
        {
            BaseAddress = servers.BaseAddress,
            AuthenticationEndpoint = "api/authentication",
            LicenseActivationEndpoint = "api/activation",
            LicenseEndpoint = "api/license"
        },
        new BuildSettings { BuildVersion = "1.0.0" },
        NullLoggerFactory.Instance,
        new PollyHttpRetryStrategyFactory());

    [Fact]
    public async Task A_product_key_is_refused()
    {
        await Assert.ThrowsAsync<LicensingApiException>(() => Client().GetApiKey("ABCDE-12345"));

        var seen = await servers.Received("licence/received");
        Assert.Contains(seen, r => (int)r["status"] == 401 && ((string)r["body"]).Contains("ABCDE-12345"));
    }

    [Fact]
    public async Task Deactivation_and_licence_information_are_refused()
    {
        // A refused deactivation surfaces as LicenseDeactivationException, while a refused licence
        // lookup returns null instead of throwing.
        await Assert.ThrowsAsync<LicenseDeactivationException>(() => Client().DeactivateLicense("some-api-key"));
        Assert.Null(await Client().GetLicenseInfo("some-api-key"));
    }
}
