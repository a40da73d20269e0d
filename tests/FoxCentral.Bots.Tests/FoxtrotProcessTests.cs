using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO.Pipes;
using System.Net;
using System.Text;
using FoxCentral.Domain;
using File = System.IO.File;
using FoxCentral.Web.SignalR;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Bots.Tests;

/// <summary>
/// The licensed host for the real bot programs: it records its log (the bots' answers show there)
/// and can start a second host, on the same database, at another port. The bots' session account
/// (RPADEV\user, USERDOMAIN set for the programs) is in a copy of the directory stand-in's file.
/// </summary>
public class BotProgramsFixture : BotHostFixture
{
    private string nextUrl;

    static BotProgramsFixture() =>
        UseDirectoryWith(new JObject { ["SamAccountName"] = Environment.UserName, ["GivenName"] = "Bot", ["Surname"] = "Account" });

    /// <summary>The account the bot programs sign in as.</summary>
    public static string BotAccount => @"RPADEV\" + Environment.UserName;

    /// <summary>Its RPA Central user, once the admin has added it.</summary>
    public int? BotAccountId { get; set; }

    public ConcurrentQueue<string> Log { get; } = new();

    protected override void ConfigureHost(IHostBuilder hostBuilder)
    {
        base.ConfigureHost(hostBuilder);
        // Queued runs are taken up every half second (not five).
        hostBuilder.ConfigureAppConfiguration(c => c.AddInMemoryCollection(new Dictionary<string, string> { ["JobInstantiatorSettings:MillisecondPeriod"] = "500" }));
        hostBuilder.ConfigureLogging(l => l.AddProvider(new QueueLogger(Log)));
        // Under Mono the bots poll (long polling): a bot whose program a test ended is gone 2 s
        // after its last poll (not 15).
        hostBuilder.ConfigureServices(s => s.Configure<Microsoft.AspNetCore.Http.Connections.ConnectionOptions>(o => o.DisconnectTimeout = TimeSpan.FromSeconds(2)));
        if (nextUrl != null)
        {
            var url = nextUrl;
            hostBuilder.ConfigureServices(s => s.Configure<Microsoft.AspNetCore.Server.HttpSys.HttpSysOptions>(o =>
            {
                o.UrlPrefixes.Clear();
                o.UrlPrefixes.Add(url);
            }));
        }
    }

    /// <summary>A second licensed host on the same database, served at url (stop it before the next run: it takes queued runs too).</summary>
    public async Task<IHost> StartSecondHost(string url)
    {
        nextUrl = url;
        // Its system jobs' scheduler is another one than the first host's (Quartz takes its
        // settings from the environment too).
        Environment.SetEnvironmentVariable("quartz.scheduler.instanceName", "RpaCentral-" + url);
        var host = await StartHostAsync();
        Environment.SetEnvironmentVariable("quartz.scheduler.instanceName", null);
        SetLicence(host);
        return host;
    }

    private sealed class QueueLogger(ConcurrentQueue<string> log) : ILoggerProvider, ILogger
    {
        public ILogger CreateLogger(string categoryName) => this;
        public IDisposable BeginScope<TState>(TState state) => null;
        public bool IsEnabled(LogLevel logLevel) => logLevel >= LogLevel.Information;
        public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter) => log.Enqueue(formatter(state, exception));
        public void Dispose()
        {
        }
    }
}

/// <summary>
/// The real Foxtrot.exe and RPAStarter.exe under mono (MONO_IOMAP=all; RPAStarter needs a display:
/// run the tests under xvfb-run) against the licensed host. Both read RPA Central's URL and the bot
/// name from FTSessionControl.cfg in Mono's all-users application data folder, written here and
/// removed after. The programs are found beside this test's output: the artifacts layout
/// (bin/Foxtrot/debug) or the projects' own bin folders; FOXTROT_BIN_DIR overrides both.
/// </summary>
public class FoxtrotProcessTests : IClassFixture<BotProgramsFixture>, IDisposable
{
    private static readonly string SessionControl = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolderOption.DoNotVerify), "Foxtrot Suite", "FTSessionControl.cfg");
    private readonly BotProgramsFixture fixture;
    private readonly HttpClient admin;
    private readonly List<Process> processes = new();
    private string botFolder;

    public FoxtrotProcessTests(BotProgramsFixture fixture)
    {
        this.fixture = fixture;
        fixture.SetFullLicence();
        admin = fixture.Client();
    }

    /// <summary>The bot reads its job's botflow through the REST API as its own account: a Designer the admin has added.</summary>
    private async Task EnableBotUser()
    {
        fixture.BotAccountId ??= (int)(await Botflows.Read(await admin.PostAsync("api/users", Botflows.Json(new JObject { ["username"] = BotProgramsFixture.BotAccount, ["role"] = (int)UserRole.Designer, ["enabled"] = true }))))["id"];
    }

    /// <summary>A job-botflow published to the bot, with the bot's account among its users.</summary>
    private async Task<int> CreateAssigned(string name, int botId, params string[] datasetRows)
    {
        var jobId = await Botflows.CreatePublished(admin, name, new[] { botId }, datasetRows);
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsync("api/jobbotflows/assign-users", Botflows.Json(new JObject { ["id"] = jobId, ["userIds"] = new JArray(fixture.BotAccountId) }))).StatusCode);
        return jobId;
    }

    /// <summary>Foxtrot as RPAStarter starts it, for session 1, once it has connected; answers its bot id.</summary>
    private async Task<int> StartFoxtrot()
    {
        await EnableBotUser();
        WriteSessionControl(fixture.Url);
        return await ConnectedBot(() => Start(Program("Foxtrot", "017_Foxtrot/src"), "/BOT", "/SERVER", Environment.MachineName, "/SESSIONID", "1"));
    }

    private bool Connected(IHost host = null) =>
        (host ?? fixture.Host).Services.GetRequiredService<IBotConnectionLookupService>().BotConnected(BotProgramsFixture.BotAccount, Environment.MachineName);

    private int Connections() => fixture.Log.Count(l => l.Contains("Connection established with bot"));

    [Fact]
    public async Task Foxtrot_Connects_RunsAJob_AnswersResetAndStatus_AndMovesOnRestart()
    {
        var botId = await StartFoxtrot();
        var jobId = await CreateAssigned("Pair", botId, "alpha", "beta");
        var instanceId = await Run(jobId);
        Assert.Equal("Completed", (string)(await Completion(instanceId))["status"]);
        var activities = JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}/activities?page=1&pageSize=10&sortField=recordNumber&sortDirection=asc&getOnlyCurrentPage=true"));
        Assert.Equal(new[] { "Completed", "Completed" }, activities["activities"].Select(a => (string)a["status"]));
        await fixture.Db(db => Assert.Single(db.OutputVariables.Where(v => v.JobInstanceId == instanceId && v.Name == "Total")));

        // The status checks (every second here) are answered.
        await BotHostFixture.Until(() => Task.FromResult(fixture.Log.Any(l => l.Contains($"Status update received from bot {botId}"))));
        // A reset is confirmed.
        await fixture.Db(db => db.Bots.Single(b => b.Id == botId).ResetRequired = true);
        Assert.Equal(HttpStatusCode.Accepted, (await admin.PostAsync($"api/bots/{botId}/reset", null)).StatusCode);
        await BotHostFixture.Until(async () =>
        {
            var reset = true;
            await fixture.Db(db => reset = db.Bots.Single(b => b.Id == botId).ResetRequired);
            return !reset;
        });

        await MovesOnRestart();
    }

    [Fact]
    public async Task Foxtrot_APausedRunIsTerminated_AndAnotherHoldsUntilResumed()
    {
        var botId = await StartFoxtrot();
        var jobId = await CreateAssigned("Long", botId, Enumerable.Range(1, 100).Select(i => "row" + i).ToArray());

        // A paused run terminated: its remaining records end terminated.
        var instanceId = await Running(jobId);
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{instanceId}/pause", null)).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{instanceId}/terminate", null)).StatusCode);
        Assert.True((int)(await Completion(instanceId))["terminatedCount"] > 0);

        // No more work goes out until the resume.
        instanceId = await Running(jobId);
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{instanceId}/pause", null)).StatusCode);
        await Task.Delay(500);
        var done = await Activities(instanceId);
        await Task.Delay(1000);
        Assert.Equal(done, await Activities(instanceId));
        Assert.True(done < 100);
        Assert.Equal("Paused", (string)JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}?hasDataset=true"))["status"]);
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsync($"api/instances/{instanceId}/resume", null)).StatusCode);
        Assert.Equal("Completed", (string)(await Completion(instanceId))["status"]);
        // Each record worked once and completed, the one the pause caught too.
        await BotHostFixture.Until(async () => await Activities(instanceId) == 100);
    }

    private async Task<int> Activities(int instanceId) =>
        JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}/activities?page=1&pageSize=100&sortField=recordNumber&sortDirection=asc&getOnlyCurrentPage=true"))["activities"].Count(a => (string)a["status"] == "Completed");

    private async Task<int> Run(int jobId) =>
        (int)(await Botflows.Read(await admin.PostAsync($"api/jobbotflows/{jobId}/run", Botflows.Json(new JObject()))))["instanceId"];

    private async Task<int> Running(int jobId)
    {
        var instanceId = await Run(jobId);
        await BotHostFixture.Until(async () => (string)JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}?hasDataset=true"))["status"] == "Running");
        return instanceId;
    }

    private async Task<JObject> Completion(int instanceId, int seconds = 20)
    {
        for (var wait = Stopwatch.StartNew(); ; await Task.Delay(100))
        {
            var instance = JObject.Parse(await admin.GetStringAsync($"api/instances/{instanceId}?hasDataset=true"));
            if ((string)instance["dateCompleted"] != null) return instance;
            Assert.True(wait.Elapsed.TotalSeconds < seconds, $"Not completed: {instance}");
        }
    }

    [Fact]
    public async Task RPAStarter_Connects_StartsFoxtrotForARun_AndKeepsTheNewUrlOnRestart()
    {
        await EnableBotUser();
        WriteSessionControl(fixture.Url);
        var botId = await ConnectedBot(() => Start(Path.Combine(BotFolder(), "RPAStarter.exe"), "/1"));

        var jobId = await CreateAssigned("Started", botId, "alpha", "beta");
        // The pre-task goes to the starter, which starts Foxtrot; Foxtrot takes over the session's
        // connection and the status check hands the run back to it (the dispatcher's rounds are 10 s).
        Assert.Equal("Completed", (string)(await Completion(await Run(jobId), 40))["status"]);

        var newUrl = FreeUrl();
        await fixture.Host.Services.GetRequiredService<IBotConnectionLookupService>().BroadcastRestartInitiatedEvent(newUrl);
        await BotHostFixture.Until(() => Task.FromResult(File.ReadAllText(SessionControl).Contains("URL=" + newUrl)));
    }

    [Fact]
    public async Task RPAStarter_WithoutAUrl_StaysUnconnected_AndReconnectsWhenRPACentralComesUp()
    {
        WriteSessionControl("");
        await BotHostFixture.Until(() => Task.FromResult(!Connected()));
        var connections = Connections();
        var starter = Start(Path.Combine(BotFolder(), "RPAStarter.exe"), "/1");
        await Task.Delay(4000);
        Assert.Equal(connections, Connections());

        // RPA Central not yet up at the URL the session names: the checker connects once it is.
        var url = FreeUrl();
        WriteSessionControl(url);
        await Task.Delay(4000);
        var second = await fixture.StartSecondHost(url);
        try
        {
            await BotHostFixture.Until(() => Task.FromResult(Connected(second)));

            // The bot's close message (100) on the session's pipe, answered, ends the starter.
            using var pipe = new NamedPipeClientStream(".", "LISTENERSTARTER1", PipeDirection.InOut);
            pipe.Connect(5000);
            var message = Encoding.UTF8.GetBytes("100<|||>close");
            pipe.Write(BitConverter.GetBytes(message.Length));
            pipe.Write(message);
            Assert.Equal(0, pipe.ReadByte());
            Assert.True(starter.WaitForExit(10000));
        }
        finally
        {
            await second.StopAsync();
        }
    }

    private static string FreeUrl() => $"http://127.0.0.1:{BotHostFixture.FreePort()}/";

    /// <summary>RPAStarter starts Foxtrot.exe from its own folder: both programs copied into one.</summary>
    private string BotFolder()
    {
        var folder = botFolder = Directory.CreateTempSubdirectory("rpa-bot").FullName;
        foreach (var exe in new[] { Program("RPAStarter", "018_RPAStarter"), Program("Foxtrot", "017_Foxtrot/src") })
        {
            foreach (var file in Directory.GetFiles(Path.GetDirectoryName(exe)))
                File.Copy(file, Path.Combine(folder, Path.GetFileName(file)), true);
        }
        return folder;
    }

    private async Task MovesOnRestart()
    {
        var secondUrl = FreeUrl();
        var second = await fixture.StartSecondHost(secondUrl);
        try
        {
            await fixture.Host.Services.GetRequiredService<IBotConnectionLookupService>().BroadcastRestartInitiatedEvent(secondUrl);
            await BotHostFixture.Until(() => Task.FromResult(Connected(second)));
        }
        finally
        {
            await second.StopAsync();
        }
    }

    /// <summary>Starts a program once an earlier test's bot is gone, and answers the bot it connects as (shown in /api/bots).</summary>
    private async Task<int> ConnectedBot(Action start)
    {
        await BotHostFixture.Until(() => Task.FromResult(!Connected()));
        var connections = Connections();
        start();
        await BotHostFixture.Until(() => Task.FromResult(Connections() > connections));
        var bot = Assert.Single(await fixture.Bots());
        Assert.Equal("Bot1", (string)bot["name"]);
        return (int)bot["id"];
    }

    private static void WriteSessionControl(string url)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(SessionControl)!);
        File.WriteAllText(SessionControl, $"[RPACentral]\nURL={url}\nBotName=Bot1\n");
    }

    /// <summary>The folder holding name.exe: FOXTROT_BIN_DIR, the artifacts layout, or the project's bin.</summary>
    private static string Program(string name, string projectFolder)
    {
        var folders = new[]
        {
            Environment.GetEnvironmentVariable("FOXTROT_BIN_DIR") ?? "",
            Path.Combine(AppContext.BaseDirectory, "../..", name, "debug"),
            Path.Combine(AppContext.BaseDirectory, "../../../../..", projectFolder, "bin/Debug/net48")
        };
        var folder = folders.FirstOrDefault(f => File.Exists(Path.Combine(f, name + ".exe")));
        Assert.True(folder != null, $"{name}.exe not built (looked in {string.Join(", ", folders)})");
        return Path.GetFullPath(Path.Combine(folder, name + ".exe"));
    }

    private Process Start(string exe, params string[] args)
    {
        var info = new ProcessStartInfo("mono") { WorkingDirectory = Path.GetDirectoryName(exe) };
        info.ArgumentList.Add(exe);
        foreach (var arg in args) info.ArgumentList.Add(arg);
        info.Environment["MONO_IOMAP"] = "all";
        info.Environment["USERDOMAIN"] = "RPADEV";
        var process = Process.Start(info)!;
        processes.Add(process);
        return process;
    }

    public void Dispose()
    {
        foreach (var process in processes)
        {
            if (!process.HasExited) process.Kill(true);
            process.WaitForExit();
        }
        File.Delete(SessionControl);
        if (botFolder != null) Directory.Delete(botFolder, true);
    }
}
