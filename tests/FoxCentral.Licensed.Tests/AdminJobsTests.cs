using System.Net;
using System.Text;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.SystemJobs.AuditLog;
using Microsoft.AspNetCore.TestHost;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Licensed.Tests;

/// <summary>
/// Audit log, users, global settings, credential vault and app info through HTTP behind the licence
/// check. The users they add are in a copy of the Active Directory stand-in's file (the shipped
/// directory.json plus them) that RPA_DIRECTORY_FILE names.
/// </summary>
public class AdminJobsTests : IClassFixture<LicensedHostFixture>
{
    private const string Admin = LicensedHostFixture.AdminUser;
    private readonly LicensedHostFixture fixture;

    /// <summary>
    /// Each entry is built from the account name alone, for example "dora" → SamAccountName "dora",
    /// GivenName "Dora", Surname "Test"; the users test expects "Dora" back as firstName.
    /// </summary>
    static AdminJobsTests() =>
        LicensedHostFixture.UseDirectoryWith(new[] { "dora", "carl", "pia", "otto", "nina" }.Select(name => new JObject { ["SamAccountName"] = name, ["GivenName"] = char.ToUpper(name[0]) + name[1..], ["Surname"] = "Test" }).ToArray());

    public AdminJobsTests(LicensedHostFixture fixture) => this.fixture = fixture;

    /// <summary>
    /// Newtonsoft serialisation, so a plain string is sent as a JSON string literal, for example
    /// Json(@"RPADEV\dora") sends "RPADEV\\dora".
    /// </summary>
    private static StringContent Json(object value) => new(JsonConvert.SerializeObject(value), Encoding.UTF8, "application/json");

    /// <summary>The message of an answer (the API writes plain strings as JSON).</summary>
    private static async Task<string> MessageAsync(HttpResponseMessage response) => JsonConvert.DeserializeObject<string>(await response.Content.ReadAsStringAsync());

    /// <summary>
    /// Each call resolves the context in a scope of its own and disposes the scope when action
    /// returns. Reads therefore come from a fresh context, and action must return a finished value
    /// (a count, an id, a bool) rather than a query.
    /// </summary>
    private T InDb<T>(Func<FoxCentralContext, T> action)
    {
        using var scope = fixture.Host.Services.CreateScope();
        return action(scope.ServiceProvider.GetRequiredService<FoxCentralContext>());
    }

    [Fact]
    public async Task AuditLog_PostEvent_DownloadCsv_AndPurgeByAppInfoRetention()
    {
        var admin = fixture.CreateClient(Admin);
        // Kestrel gives every request the caller's address, which the client event must carry.
        var posted = await fixture.Host.GetTestServer().SendAsync(c =>
        {
            c.Connection.RemoteIpAddress = IPAddress.Loopback;
            c.Request.Method = "POST";
            c.Request.Path = "/api/auditlog";
            // Reuses the admin client's Authorization header, so the event is recorded under the
            // admin user.
            c.Request.Headers.Authorization = admin.DefaultRequestHeaders.Authorization!.ToString();
            c.Request.ContentType = "application/json";
            // Type 1 shows up in the CSV as "Update", which the download check below expects.
            c.Request.Body = new MemoryStream(Encoding.UTF8.GetBytes("{\"type\":1,\"name\":\"Designer_Opened\",\"machineName\":\"PC1\"}"));
        });
        Assert.Equal(200, posted.Response.StatusCode);

        // A client event must carry the caller's address: the test client's requests have none.
        var noAddress = await admin.PostAsync("/api/auditlog", Json(new { type = 1, name = "x" }));
        Assert.Equal(HttpStatusCode.BadRequest, noAddress.StatusCode);
        // The refusal's message names the missing IP.
        Assert.Contains("IP", await noAddress.Content.ReadAsStringAsync());

        var csv = await admin.GetAsync("/api/auditlog/download");
        Assert.Equal("text/csv", csv.Content.Headers.ContentType!.MediaType);
        var lines = (await csv.Content.ReadAsStringAsync()).Split('\n');
        Assert.StartsWith("Date,Type,Name,", lines[0]);
        // The posted event's row carries its type, name, machine name and the admin's user name.
        Assert.Contains(lines, l => l.Contains(",Update,Designer_Opened,") && l.Contains(",PC1,") && l.Contains(Admin));

        // An event older than the retention that app info sets is purged by the system job.
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsync("/api/applicationinfo/set-audit-log-retention-period", Json(new { retentionPeriod = 30 }))).StatusCode);
        InDb(db =>
        {
            // Dated 31 days back, one day past the 30-day retention just set, so it falls inside
            // the purge and the freshly posted event does not.
            db.AuditLogEvents.Add(new AuditLogEvent { Timestamp = DateTimeOffset.UtcNow.AddDays(-31), Name = "Old_Event" });
            return db.SaveChanges();
        });
        // The system job as Quartz's job factory makes it (from the host's container).
        await fixture.Host.Services.GetRequiredService<AuditLogPurgeJob>().Execute(null);
        // The job was run with a null context and logged its own event,
        // "Configuration_Settings_AutoPurge", with the count of rows it deleted: only Old_Event.
        Assert.True(InDb(db => db.AuditLogEvents.Any(e => e.Name == "Configuration_Settings_AutoPurge" && e.DetailOne == "1 events deleted")));
        Assert.False(InDb(db => db.AuditLogEvents.Any(e => e.Name == "Old_Event")));
        Assert.True(InDb(db => db.AuditLogEvents.Any(e => e.Name == "Designer_Opened")));
    }

    [Fact]
    public async Task Users_AddFromDirectory_List_Get_UpdateRole_Validate_Prefs_Delete()
    {
        var admin = fixture.CreateClient(Admin);
        // AddUserAsync returns the new user's id, which the later lookups, the update and the
        // delete use.
        var id = await fixture.AddUserAsync("dora", UserRole.Designer);

        var listed = JArray.Parse(await admin.GetStringAsync("/api/users"));
        var dora = listed.Single(u => (int)u["id"] == id);
        // The directory account name comes back prefixed with the "RPADEV\" domain.
        Assert.Equal(@"RPADEV\dora", (string)dora["username"]);
        Assert.Equal("Dora", (string)dora["firstName"]);

        var role = await admin.PutAsync("/api/users/update-role", Json(new { id, role = UserRole.Participant }));
        Assert.Equal(UserRole.Participant, (UserRole)(int)JObject.Parse(await role.Content.ReadAsStringAsync())["role"]);
        // The backslash is URL-encoded as %5C. The role field holds 2, the value the update above
        // answered as Participant.
        Assert.Equal(2, (int)JObject.Parse(await admin.GetStringAsync("/api/users/RPADEV%5Cdora"))["role"]);

        var duplicate = await admin.PostAsync("/api/users/validate-username", Json(@"RPADEV\dora"));
        Assert.Equal("User already exists", await MessageAsync(duplicate));
        // "nina" is in the directory but was never added, so validation passes.
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync("/api/users/validate-username", Json(@"RPADEV\nina"))).StatusCode);

        var doraClient = fixture.CreateClient(@"RPADEV\dora");
        // With no userId in the body, prefs are stored for the calling user.
        Assert.Equal(HttpStatusCode.OK, (await doraClient.PutAsync("/api/users/prefs", Json(new { userPrefs = "{\"theme\":\"dark\"}" }))).StatusCode);
        // Prefs come back as a JSON string holding JSON text, so one deserialisation yields the
        // stored text.
        Assert.Equal("{\"theme\":\"dark\"}", JsonConvert.DeserializeObject<string>(await doraClient.GetStringAsync("/api/users/prefs")));

        Assert.Equal(HttpStatusCode.NoContent, (await admin.DeleteAsync($"/api/users/{id}")).StatusCode);
        // After deletion the lookup by name still answers, but with isValid false rather than 404.
        Assert.False((bool)JObject.Parse(await admin.GetStringAsync("/api/users/RPADEV%5Cdora"))["isValid"]);
        // The audit CSV records both the addition and the deletion under the user's full name.
        var audit = (await admin.GetStringAsync("/api/auditlog/download")).Split('\n');
        Assert.Contains(audit, l => l.Contains("Security_UserAdded") && l.Contains(@"RPADEV\dora"));
        Assert.Contains(audit, l => l.Contains("Security_UserDeleted") && l.Contains(@"RPADEV\dora"));

        // A name the directory doesn't know is refused.
        var unknown = await admin.PostAsync("/api/users", Json(new { username = @"RPADEV\ghost", role = UserRole.Designer, enabled = true }));
        // "ghost" is missing from the directory, so adding it is refused with 400 and a plain
        // message.
        Assert.Equal(HttpStatusCode.BadRequest, unknown.StatusCode);
        Assert.Equal("Invalid username", await MessageAsync(unknown));
    }

    [Fact]
    public async Task RolePolicies_RefuseUsersWithoutTheRole()
    {
        await fixture.AddUserAsync("pia", UserRole.Participant);
        // carl has the Designer role but is disabled, which the last check relies on.
        var carlId = await fixture.AddUserAsync("carl", UserRole.Designer, enabled: false);
        var participant = fixture.CreateClient(@"RPADEV\pia");

        // Every request below comes from a Participant and is answered 403.
        Assert.Equal(HttpStatusCode.Forbidden, (await participant.GetAsync("/api/users")).StatusCode);
        Assert.Equal(HttpStatusCode.Forbidden, (await participant.PostAsync("/api/jobbotflows/1/publish?published=true", null)).StatusCode);
        Assert.Equal(HttpStatusCode.Forbidden, (await participant.PutAsync("/api/jobbotflows/update-allow-concurrent-instances", Json(new { botflowId = 1, allowConcurrentInstances = true }))).StatusCode);
        // Another user's preferences are neither read nor written.
        Assert.Equal(HttpStatusCode.Forbidden, (await participant.GetAsync($"/api/users/prefs?userId={carlId}")).StatusCode);
        Assert.Equal(HttpStatusCode.Forbidden, (await participant.PutAsync("/api/users/prefs", Json(new { userId = carlId, userPrefs = "{}" }))).StatusCode);
        Assert.Equal(HttpStatusCode.Forbidden, (await participant.PostAsync("/api/botflows/Refused", Json(new { }))).StatusCode);
        Assert.Equal(HttpStatusCode.Forbidden, (await participant.PutAsync("/api/applicationinfo/set-audit-log-retention-period", Json(new { retentionPeriod = 1 }))).StatusCode);
        // carl's request has no remote address, so if authorisation had passed, the answer would
        // be 400. The 403 shows a disabled user is stopped first.
        Assert.Equal(HttpStatusCode.Forbidden, (await fixture.CreateClient(@"RPADEV\carl").PostAsync("/api/auditlog", Json(new { type = 1, name = "x" }))).StatusCode);
    }

    [Fact]
    public async Task Settings_SetAndReadEach()
    {
        var admin = fixture.CreateClient(Admin);
        // Asserts 200 on every write and returns the answer's body for callers that want it.
        async Task<string> Set(string name, object value)
        {
            var response = await admin.PutAsync("/api/settings/" + name, Json(value));
            Assert.Equal(HttpStatusCode.OK, response.StatusCode);
            return await response.Content.ReadAsStringAsync();
        }

        // Booleans are sent as JSON true/false. The max-versions count is sent as a JSON string.
        await Set("SetAllowDesignerAccessToRPAC", false);
        Assert.Equal("false", await admin.GetStringAsync("/api/settings/GetAllowDesignerAccessToRPAC"));
        await Set("SetMaxBotflowVersions", "7");
        Assert.Equal("7", await admin.GetStringAsync("/api/settings/GetMaxBotflowVersions"));
        await Set("SetEnforceMaxBotflowVersioning", true);
        Assert.Equal("true", await admin.GetStringAsync("/api/settings/GetEnforceMaxBotflowVersioning"));
        await Set("UpdateAllowConcurrentInstances", false);
        // UpdateAllowConcurrentInstances is read back through app info, not through a settings
        // getter.
        Assert.False((bool)JObject.Parse(await admin.GetStringAsync("/api/applicationinfo"))["allowConcurrentInstances"]);

        // A count that isn't a number is stored as 0.
        await Set("SetMaxBotflowVersions", "many");
        // "many" is not a number and reads back as "0".
        Assert.Equal("0", await admin.GetStringAsync("/api/settings/GetMaxBotflowVersions"));
    }

    [Fact]
    public async Task Credentials_Create_Read_Decrypt_Update_Permissions_Designers_Delete()
    {
        var admin = fixture.CreateClient(Admin);
        // The admin's id comes from currentuser, because credential routes are keyed by user id.
        var adminId = (int)JObject.Parse(await admin.GetStringAsync("/api/users/currentuser"))["id"];
        var designerId = await fixture.AddUserAsync("otto", UserRole.Designer);

        var created = await admin.PostAsync($"/api/credentials/CreateCredential/{adminId}", Json(new
        {
            name = "Mailbox", username = "robot", password = "s3cret", description = "mail",
            additionalFields = new[] { new { name = "pin", value = "1234" } }
        }));
        Assert.Equal(HttpStatusCode.OK, created.StatusCode);

        var list = JArray.Parse(await admin.GetStringAsync($"/api/credentials/GetCredentialsByUser/{adminId}"));
        var credentialId = (int)list.Single(c => (string)c["name"] == "Mailbox")["id"];
        // The plain read leaves password null; only the decrypted read returns it.
        var plain = JObject.Parse(await admin.GetStringAsync($"/api/credentials/GetCredentialByCredentialId/{adminId}/{credentialId}"));
        Assert.Null((string)plain["password"]);
        // createdBy holds the creator's display name, not the account name.
        Assert.Equal("Ada Admin", (string)plain["createdBy"]);
        var decrypted = JObject.Parse(await admin.GetStringAsync($"/api/credentials/GetDecryptedCredentialByCredentialId/{adminId}/{credentialId}"));
        Assert.Equal("s3cret", (string)decrypted["password"]);
        Assert.Equal("1234", (string)decrypted["additionalFields"][0]["value"]);
        // The stored column differs from the plain password, so only the decrypting endpoint
        // yields "s3cret".
        Assert.NotEqual("s3cret", InDb(db => db.Credentials.Single(c => c.Id == credentialId).Password));
        // Another signed-in user can't read them under the admin's id.
        var otto = fixture.CreateClient(@"RPADEV\otto");
        // otto is signed in, but a request under the admin's id is refused with 403, by id and by
        // name alike.
        Assert.Equal(HttpStatusCode.Forbidden, (await otto.GetAsync($"/api/credentials/GetDecryptedCredentialByCredentialId/{adminId}/{credentialId}")).StatusCode);
        Assert.Equal(HttpStatusCode.Forbidden, (await otto.GetAsync($"/api/credentials/GetDecryptedCredentialByCredentialName/{adminId}/mailbox")).StatusCode);

        var updated = await admin.PutAsync($"/api/credentials/UpdateCredential/{adminId}/{credentialId}", Json(new
        {
            name = "Mailbox", username = "robot2", password = "n3w", additionalFields = Array.Empty<object>()
        }));
        Assert.Equal(HttpStatusCode.OK, updated.StatusCode);
        // The credential is named "Mailbox" but found as "mailbox", so the lookup by name ignores
        // case.
        var byName = JObject.Parse(await admin.GetStringAsync($"/api/credentials/GetDecryptedCredentialByCredentialName/{adminId}/mailbox"));
        Assert.Equal("n3w", (string)byName["password"]);
        Assert.Equal("robot2", (string)byName["username"]);

        // The designer sees it only once permitted.
        Assert.Empty(JArray.Parse(await admin.GetStringAsync($"/api/credentials/GetCredentialsByUser/{designerId}")));
        // The body is the designer's id as a JSON string, for example "12".
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsync($"/api/credentials/UpdateCredentialPermissions/{adminId}/{credentialId}", Json(designerId.ToString()))).StatusCode);
        Assert.Single(JArray.Parse(await admin.GetStringAsync($"/api/credentials/GetCredentialsByUser/{designerId}")));
        Assert.Contains(JArray.Parse(await admin.GetStringAsync($"/api/credentials/GetAllDesigners/{adminId}")), d => (int)d["id"] == designerId);
        Assert.Contains(JArray.Parse(await admin.GetStringAsync($"/api/credentials/GetAllDesignersByCredentialID/{adminId}/{credentialId}")), d => (int)d["id"] == designerId);

        // Deleted by credential id alone. Reading it afterwards answers 404.
        Assert.Equal(HttpStatusCode.OK, (await admin.DeleteAsync($"/api/credentials/DeleteCredential/{credentialId}")).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync($"/api/credentials/GetCredentialByCredentialId/{adminId}/{credentialId}")).StatusCode);

        // A credential for a user RPA Central doesn't hold is refused.
        var noUser = await admin.PostAsync("/api/credentials/CreateCredential/9999", Json(new { name = "x", password = "y" }));
        // Creating a credential for user id 9999, which RPA Central does not hold, answers 404.
        Assert.Equal(HttpStatusCode.NotFound, noUser.StatusCode);
    }

    [Fact]
    public async Task AppInfo_Read_AcknowledgeNotifications_SetRetention()
    {
        var admin = fixture.CreateClient(Admin);
        // The notification is added straight to the database, and its generated id is returned
        // after SaveChanges.
        var notificationId = InDb(db =>
        {
            var notification = new Notification { NotificationType = NotificationType.Warning, Description = "Disk nearly full" };
            db.Notifications.Add(notification);
            db.SaveChanges();
            return notification.Id;
        });

        var info = JObject.Parse(await admin.GetStringAsync("/api/applicationinfo"));
        Assert.Equal(Admin, (string)info["currentUser"]["username"]);
        Assert.Contains(info["unacknowledgedNotifications"], n => (int)n["id"] == notificationId);

        // Acknowledging takes an array of ids, answers 204 and removes the notification from the
        // unacknowledged list.
        Assert.Equal(HttpStatusCode.NoContent, (await admin.PostAsync("/api/applicationinfo/acknowledge-notifications", Json(new[] { notificationId }))).StatusCode);
        Assert.DoesNotContain(JObject.Parse(await admin.GetStringAsync("/api/applicationinfo"))["unacknowledgedNotifications"], n => (int)n["id"] == notificationId);

        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsync("/api/applicationinfo/set-audit-log-retention-period", Json(new { retentionPeriod = 45 }))).StatusCode);
        // The API names the field "auditRentionDays", and the test reads it under that name.
        Assert.Equal(45, (int)JObject.Parse(await admin.GetStringAsync("/api/applicationinfo"))["auditRentionDays"]);

        var empty = await admin.PostAsync("/api/applicationinfo/acknowledge-notifications", Json(Array.Empty<int>()));
        // An empty id array is answered with a plain message.
        Assert.Equal("No notification ids were supplied.", await MessageAsync(empty));
        var negative = await admin.PutAsync("/api/applicationinfo/set-audit-log-retention-period", Json(new { retentionPeriod = -1 }));
        // A negative retention period is refused with 400.
        Assert.Equal(HttpStatusCode.BadRequest, negative.StatusCode);
        Assert.Equal("Retention period is invalid.", await MessageAsync(negative));
    }
}
