using FoxCentral.Domain;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.Models;
using FoxCentral.Web.Mappers;

namespace FoxCentral.Licence.Tests;

public class NwcClientTests : IClassFixture<OutsideServersFixture>
{
    private readonly OutsideServersFixture servers;

    public NwcClientTests(OutsideServersFixture servers) => this.servers = servers;

    [Fact]
    public async Task Completed_and_failed_results_reach_the_callback()
    {
        var client = new NwcClient(new HttpClient(), new CVariablesToJOBjectMapper(), new HttpResponseToCallbackEventMapper());
        var output = new CVariable { Name = "answer", DataType = CVariableDataType.Int };
        // An Int output named "answer" holding 42, which the body check below expects as
        // {"answer": 42}.
        output.SetJsonValue(42);

        var completed = await client.PostCompletedJobInstanceResult(servers.BaseAddress + "nwc/job/7?a=1", "corr-1", new[] { output });
        var failed = await client.PostFailedJobInstanceResult(servers.BaseAddress + "nwc/job/8?a=1", "corr-2",
            new NwcFailureMessage { Error = "bot crashed" });

        Assert.True(completed.WasSuccessful);
        Assert.True(failed.WasSuccessful);
        var seen = await servers.Received("nwc/received");
        // Single also asserts that exactly one request reached each path.
        var first = seen.Single(r => (string)r["path"] == "/nwc/job/7");
        Assert.Equal("?a=1", (string)first["query"]);
        Assert.Equal("corr-1", (string)first["correlationId"]);
        Assert.Equal(42, (int)Newtonsoft.Json.Linq.JObject.Parse((string)first["body"])["answer"]);
        var second = seen.Single(r => (string)r["path"] == "/nwc/job/8");
        // The failed-result post adds status=Failed to the existing query with "&", giving
        // "?a=1&status=Failed".
        Assert.Equal("?a=1&status=Failed", (string)second["query"]);
        Assert.Equal("corr-2", (string)second["correlationId"]);
        // The failure message is serialised with a camel-case property name: Error becomes
        // "error".
        Assert.Equal("{\"error\":\"bot crashed\"}", (string)second["body"]);
    }
}
