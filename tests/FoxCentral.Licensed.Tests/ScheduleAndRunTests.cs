using System.IO.Compression;
using System.Net;
using System.Net.Http.Json;
using System.Text;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Licensed.Tests;

/// <summary>Schedules (issue 7 job 4) and runs of a job-botflow (job 5) through /api/jobbotflows.</summary>
public class ScheduleAndRunTests : IClassFixture<LicensedHostFixture>
{
    private readonly LicensedHostFixture fixture;
    private readonly HttpClient admin;

    public ScheduleAndRunTests(LicensedHostFixture fixture)
    {
        this.fixture = fixture;
        admin = fixture.CreateClient(LicensedHostFixture.AdminUser);
    }

    [Fact]
    public async Task Schedule_AddUpdateManualStartDelete_AndTheInstantiatorStartsItWhenDue()
    {
        var jobId = await PublishedJobBotflows.CreatePublishedAsync(fixture, admin, "Scheduled", withInput: false);
        var schedule = new JObject { ["startDate"] = DateTimeOffset.UtcNow.AddHours(1), ["isRecurring"] = false, ["timeZoneId"] = "UTC" };

        var added = await PublishedJobBotflows.ReadAsync(await admin.PostAsync($"/api/jobbotflows/{jobId}/add-schedule", PublishedJobBotflows.Json(schedule)));
        schedule["id"] = added["id"];
        schedule["startDate"] = DateTimeOffset.UtcNow.AddSeconds(2);
        var updated = await PublishedJobBotflows.ReadAsync(await admin.PutAsync($"/api/jobbotflows/{jobId}/update-schedule", PublishedJobBotflows.Json(schedule)));
        var manual = await PublishedJobBotflows.ReadAsync(await admin.PutAsync($"/api/jobbotflows/{jobId}/update-manual-start", null));

        Assert.Equal(added["id"], updated["id"]);
        Assert.True((bool)manual["allowManualStart"]);
        var instance = await PublishedJobBotflows.WaitForInstanceAsync(fixture, jobId);
        Assert.Equal("Scheduler", instance.Originator);

        var delete = new JObject { ["botflowId"] = jobId, ["startEventType"] = (int)StartEventType.Schedule, ["startEventId"] = added["id"] };
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsync("/api/jobbotflows/delete-startevent", PublishedJobBotflows.Json(delete))).StatusCode);
        // The manual start is now the last start event, which the code keeps.
        delete["startEventType"] = (int)StartEventType.Manual;
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PutAsync("/api/jobbotflows/delete-startevent", PublishedJobBotflows.Json(delete))).StatusCode);
    }

    [Fact]
    public async Task Run_QueuesAnInstanceWithTheInputs_AndAnUnknownJobBotflowIsNotFound()
    {
        var jobId = await PublishedJobBotflows.CreatePublishedAsync(fixture, admin, "Run", withInput: true);

        var run = await PublishedJobBotflows.ReadAsync(await admin.PostAsync($"/api/jobbotflows/{jobId}/run", PublishedJobBotflows.Json(new JObject { ["Customer"] = "Globex" })));
        var onBot = await PublishedJobBotflows.ReadAsync(await admin.PostAsync($"/api/jobbotflows/{jobId}/run-on-bot/{PublishedJobBotflows.BotId}", PublishedJobBotflows.Json(new JObject())));

        var instance = await PublishedJobBotflows.InstanceAsync(fixture, (int)run["instanceId"]);
        Assert.Equal("Globex", instance.InputVariables.Single(v => v.Name == "Customer").GetValue());
        Assert.Empty(instance.JobInstanceEvents);
        Assert.True((int)onBot["instanceId"] > (int)run["instanceId"]);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.PostAsync("/api/jobbotflows/999999/run", PublishedJobBotflows.Json(new JObject()))).StatusCode);
    }
}

/// <summary>A published job-botflow with one enabled bot, made through /api/jobbotflows and /api/botflows.</summary>
internal static class PublishedJobBotflows
{
    public static int BotId { get; private set; }

    public static StringContent Json(JToken body) => new(body.ToString(), Encoding.UTF8, "application/json");

    public static async Task<JObject> ReadAsync(HttpResponseMessage response)
    {
        var body = await response.Content.ReadAsStringAsync();
        Assert.True(response.IsSuccessStatusCode, $"{(int)response.StatusCode} {body}");
        return JObject.Parse(body);
    }

    public static async Task<int> CreatePublishedAsync(LicensedHostFixture fixture, HttpClient client, string name, bool withInput)
    {
        // Bots join through the hub (issue 8); here the test enters an approved, enabled one.
        using (var scope = fixture.Host.Services.CreateScope())
        {
            var db = scope.ServiceProvider.GetRequiredService<FoxCentralContext>();
            var bot = new Bot("bot", "machine-" + name, "17.6.3", "test", "Bot " + name) { AccessRequested = false, Enabled = true };
            db.Bots.Add(bot);
            await db.SaveChangesAsync();
            BotId = bot.Id;
        }

        var job = await ReadAsync(await client.PostAsync("/api/jobbotflows", Json(new JObject { ["name"] = name + Guid.NewGuid().ToString("N") })));
        var jobId = (int)job["id"];
        var content = await client.PutAsync($"/api/botflows/{job["botflowContentId"]}", new StringContent(Payload(withInput), Encoding.UTF8, "application/json"));
        Assert.Equal(HttpStatusCode.NoContent, content.StatusCode);
        var bots = await client.PutAsync("/api/jobbotflows/update-botflow-bots", Json(new JObject { ["botflowId"] = jobId, ["botIds"] = new JArray(BotId) }));
        Assert.Equal(HttpStatusCode.OK, bots.StatusCode);
        var publish = await client.PostAsync($"/api/jobbotflows/{jobId}/publish?published=true", null);
        Assert.Equal(HttpStatusCode.OK, publish.StatusCode);
        return jobId;
    }

    /// <summary>A botflow as the designer saves it: the project JSON gzipped and base64 encoded under "Botflow".</summary>
    private static string Payload(bool withInput)
    {
        var variables = new JArray(Variable("Total", 2, 0, false, true));
        if (withInput)
        {
            variables.Add(Variable("Customer", 1, "Acme", true, false));
        }
        var project = new JObject { ["Variables"] = variables, ["TaskGroups"] = new JArray(new JObject { ["Tasks"] = new JArray(new JObject { ["Actions"] = new JArray(new JObject()) }) }) };
        var zipped = new MemoryStream();
        using (var gzip = new GZipStream(zipped, CompressionMode.Compress))
        {
            gzip.Write(Encoding.UTF8.GetBytes(project.ToString()));
        }
        return new JObject { ["Botflow"] = Convert.ToBase64String(zipped.ToArray()) }.ToString();
    }

    private static JObject Variable(string name, int dataType, object value, bool input, bool output) => new()
    {
        [NorroVex.CVar.mstr_mstrVariableName] = name,
        [NorroVex.CVar.mstr_mvenmVariableDataType] = dataType,
        [NorroVex.CVar.mstr_mobjVariableValue] = JToken.FromObject(value),
        [NorroVex.CVar.mstr_mblnInputVariable] = input,
        [NorroVex.CVar.mstr_mblnOutputVariable] = output,
        [NorroVex.CVar.mstr_mvenmCulture] = (int)NorroVex.CVar.genmCulture.System,
    };

    public static async Task<JobInstance> InstanceAsync(LicensedHostFixture fixture, int instanceId)
    {
        using var scope = fixture.Host.Services.CreateScope();
        var db = scope.ServiceProvider.GetRequiredService<FoxCentralContext>();
        return await db.JobInstances.Include(i => i.InputVariables).Include(i => i.JobInstanceEvents).SingleAsync(i => i.Id == instanceId);
    }

    public static async Task<JobInstance> WaitForInstanceAsync(LicensedHostFixture fixture, int jobId)
    {
        for (var tries = 0; tries < 60; tries++)
        {
            using (var scope = fixture.Host.Services.CreateScope())
            {
                var instance = await scope.ServiceProvider.GetRequiredService<FoxCentralContext>().JobInstances.FirstOrDefaultAsync(i => i.JobId == jobId);
                if (instance != null)
                {
                    return instance;
                }
            }
            await Task.Delay(500);
        }
        throw new TimeoutException("No instance of job " + jobId);
    }
}
