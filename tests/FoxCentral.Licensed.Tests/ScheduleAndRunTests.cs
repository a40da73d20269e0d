/*
 * Tests start events, runs and bot-role changes of published job-botflows. Each job-botflow comes
 * from PublishedJobBotflows, which writes an enabled bot to the database and publishes a uniquely
 * named job-botflow to it. Instances are read straight from the database through a new scope,
 * either once by id or by polling until the scheduler or a start request has queued one. BotId is
 * shared static state holding the bot from the latest CreatePublishedAsync call, so each test
 * reads it right after creating its job-botflow, which works because test parallelization is
 * disabled.
 */
using System.Net;
using System.Net.Http.Json;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Licensed.Tests;

/// <summary>Schedules and runs of a job-botflow through /api/jobbotflows.</summary>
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
        // The first schedule starts an hour ahead, so it cannot fire before it is updated.
        var schedule = new JObject { ["startDate"] = DateTimeOffset.UtcNow.AddHours(1), ["isRecurring"] = false, ["timeZoneId"] = "UTC" };

        var added = await Botflows.Read(await admin.PostAsync($"/api/jobbotflows/{jobId}/add-schedule", Botflows.Json(schedule)));
        schedule["id"] = added["id"];
        // The update keeps the returned id and moves the start two seconds ahead; the instantiator
        // must then queue an instance within WaitForInstanceAsync's polling window of about 30
        // seconds.
        schedule["startDate"] = DateTimeOffset.UtcNow.AddSeconds(2);
        var updated = await Botflows.Read(await admin.PutAsync($"/api/jobbotflows/{jobId}/update-schedule", Botflows.Json(schedule)));
        // update-manual-start is sent with no body and answers the job-botflow with
        // allowManualStart set.
        var manual = await Botflows.Read(await admin.PutAsync($"/api/jobbotflows/{jobId}/update-manual-start", null));

        Assert.Equal(added["id"], updated["id"]);
        Assert.True((bool)manual["allowManualStart"]);
        var instance = await PublishedJobBotflows.WaitForInstanceAsync(fixture, jobId);
        // Originator Scheduler shows that the instance came from the schedule and not from a run
        // request.
        Assert.Equal("Scheduler", instance.Originator);

        // Start events are deleted by type and id; this removes the schedule and leaves the manual
        // start.
        var delete = new JObject { ["botflowId"] = jobId, ["startEventType"] = (int)StartEventType.Schedule, ["startEventId"] = added["id"] };
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsync("/api/jobbotflows/delete-startevent", Botflows.Json(delete))).StatusCode);
        // The manual start is now the last start event, which the code keeps.
        delete["startEventType"] = (int)StartEventType.Manual;
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PutAsync("/api/jobbotflows/delete-startevent", Botflows.Json(delete))).StatusCode);
    }

    [Fact]
    public async Task WeeklySchedule_WithExactRuns_EndsOnItsLastRun()
    {
        var jobId = await PublishedJobBotflows.CreatePublishedAsync(fixture, admin, "Weekly", withInput: false);
        var today = DateTimeOffset.UtcNow.Date;
        // Days to the Wednesday after next: (Wednesday - today + 7) % 7 gives 0 to 6, and 7 more
        // skips a week. On a Friday (5) that is (3 - 5 + 7) % 7 = 5, plus 7 gives 12 days; on a
        // Wednesday it gives 7.
        var wednesday = today.AddDays(7 + ((int)DayOfWeek.Wednesday - (int)today.DayOfWeek + 7) % 7);
        // 10:00 on that day with a zero offset, matching the schedule's UTC time zone.
        var start = new DateTimeOffset(wednesday.AddHours(10), TimeSpan.Zero);

        // Each call adds another schedule to the same job-botflow and answers the endDate the host
        // computed for three exact runs.
        async Task<DateTimeOffset> EndDate(string daysOfWeek)
        {
            var schedule = new JObject
            {
                ["startDate"] = start, ["isRecurring"] = true, ["interval"] = 2, ["intervalType"] = (int)RecurrenceInterval.Weeks,
                ["untilType"] = (int)RecurrenceType.ExactRuns, ["exactRuns"] = 3, ["daysOfWeek"] = daysOfWeek, ["timeZoneId"] = "UTC",
            };
            return (DateTimeOffset)(await Botflows.Read(await admin.PostAsync($"/api/jobbotflows/{jobId}/add-schedule", Botflows.Json(schedule))))["endDate"];
        }

        // Every second Wednesday: the third run is four weeks after the first.
        Assert.Equal(start.AddDays(28), await EndDate("Wednesday"));
        // The two-week cycle begins on the start day: Wednesday, Friday, then Monday.
        Assert.Equal(start.AddDays(5), await EndDate("Monday,Wednesday,Friday"));
    }

    [Fact]
    public async Task Run_QueuesAnInstanceWithTheInputs_AndAnUnknownJobBotflowIsNotFound()
    {
        var jobId = await PublishedJobBotflows.CreatePublishedAsync(fixture, admin, "Run", withInput: true);

        // run takes the input values as its JSON body, and run-on-bot targets the bot made for
        // this job-botflow.
        var run = await Botflows.Read(await admin.PostAsync($"/api/jobbotflows/{jobId}/run", Botflows.Json(new JObject { ["Customer"] = "Globex" })));
        var onBot = await Botflows.Read(await admin.PostAsync($"/api/jobbotflows/{jobId}/run-on-bot/{PublishedJobBotflows.BotId}", Botflows.Json(new JObject())));

        // The instance is loaded with its inputs and events; a freshly queued instance is expected
        // to have no events yet.
        var instance = await PublishedJobBotflows.InstanceAsync(fixture, (int)run["instanceId"]);
        Assert.Equal("Globex", instance.InputVariables.Single(v => v.Name == "Customer").GetValue());
        Assert.Empty(instance.JobInstanceEvents);
        // The second request queues a separate instance, with a higher id than the first.
        Assert.True((int)onBot["instanceId"] > (int)run["instanceId"]);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.PostAsync("/api/jobbotflows/999999/run", Botflows.Json(new JObject()))).StatusCode);
    }

    [Fact]
    public async Task BotRole_LeavesUnattended_OnlyOnceTheLatestRunHasEnded()
    {
        var jobId = await PublishedJobBotflows.CreatePublishedAsync(fixture, admin, "Role", withInput: false);
        // Changing the bot to Attended is refused while its run is still queued, and accepted once
        // that run is terminated.
        var attended = new { id = PublishedJobBotflows.BotId, botRole = (int)BotRoleType.Attended };
        var run = await Botflows.Read(await admin.PostAsync($"/api/jobbotflows/{jobId}/run", Botflows.Json(new JObject())));

        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PutAsJsonAsync("/api/bots/Botrole", attended)).StatusCode);
        Assert.True((await admin.PostAsync($"/api/instances/{(int)run["instanceId"]}/terminate", null)).IsSuccessStatusCode);
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsJsonAsync("/api/bots/Botrole", attended)).StatusCode);
    }
}

/// <summary>A published job-botflow with one enabled bot, made through /api/jobbotflows and /api/botflows.</summary>
internal static class PublishedJobBotflows
{
    public static int BotId { get; private set; }

    /// <summary>A job-botflow published to an approved, enabled bot that the test enters (bots join through the hub in the bot tests).</summary>
    public static Task<int> CreatePublishedAsync(LicensedHostFixture fixture, HttpClient client, string name, bool withInput)
    {
        // The job-botflow name gets a GUID suffix in N format (32 hex digits) so that it is unique
        // in the shared database; the bot name does not get one.
        BotId = Botflows.AddEnabledBot(fixture.Host, "machine-" + name);
        return Botflows.CreatePublished(client, name + Guid.NewGuid().ToString("N"), new[] { BotId }, withInput);
    }

    public static async Task<JobInstance> InstanceAsync(LicensedHostFixture fixture, int instanceId)
    {
        using var scope = fixture.Host.Services.CreateScope();
        var db = scope.ServiceProvider.GetRequiredService<FoxCentralContext>();
        // SingleAsync throws if no instance has the id; the Includes load the inputs and events
        // the tests inspect.
        return await db.JobInstances.Include(i => i.InputVariables).Include(i => i.JobInstanceEvents).SingleAsync(i => i.Id == instanceId);
    }

    public static async Task<JobInstance> WaitForInstanceAsync(LicensedHostFixture fixture, int jobId)
    {
        // 60 tries 500 ms apart wait about 30 seconds before giving up with TimeoutException.
        for (var tries = 0; tries < 60; tries++)
        {
            // A new scope on each try gives a new context, so the query sees rows the host saved
            // after the previous try.
            using (var scope = fixture.Host.Services.CreateScope())
            {
                // The first instance of the job is returned, whichever start event created it.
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
