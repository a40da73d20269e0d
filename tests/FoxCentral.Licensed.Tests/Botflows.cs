using System.IO.Compression;
using System.Net;
using System.Net.Http.Headers;
using System.Text;
using Newtonsoft.Json.Linq;
using Microsoft.Extensions.DependencyInjection;
using NorroVex;

namespace FoxCentral.Licensed.Tests;

/// <summary>Botflow payloads as the designer sends them: the project JSON gzipped and base64 encoded under "Botflow".</summary>
internal static class Botflows
{
    private static JObject Variable(string name, int dataType, object value, bool input, bool output) => new()
    {
        [CVar.mstr_mstrVariableName] = name,
        [CVar.mstr_mvenmVariableDataType] = dataType,
        [CVar.mstr_mobjVariableValue] = JToken.FromObject(value),
        [CVar.mstr_mblnInputVariable] = input,
        [CVar.mstr_mblnOutputVariable] = output,
        [CVar.mstr_mvenmCulture] = (int)CVar.genmCulture.System,
    };

    /// <summary>Customer (text, an input unless withInput is false), one output (Total, number) and the given extra top-level members.</summary>
    public static JObject Payload(JObject extra = null, bool withInput = true)
    {
        var project = new JObject
        {
            ["Variables"] = new JArray(Variable("Customer", 1, "Acme", withInput, false), Variable("Total", 2, 0, false, true)),
            ["TaskGroups"] = new JArray(new JObject { ["Tasks"] = new JArray(new JObject { ["Actions"] = new JArray(new JObject()) }) }),
        };
        var zipped = new MemoryStream();
        using (var gzip = new GZipStream(zipped, CompressionMode.Compress))
        {
            gzip.Write(Encoding.UTF8.GetBytes(project.ToString()));
        }
        var payload = new JObject { ["Botflow"] = Convert.ToBase64String(zipped.ToArray()) };
        if (extra != null) payload.Merge(extra);
        return payload;
    }

    public static StringContent Json(object body) => new(body is string s ? s : Newtonsoft.Json.JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");

    /// <summary>The answer's JSON object, after checking that it succeeded.</summary>
    public static async Task<JObject> Read(HttpResponseMessage response)
    {
        var body = await response.Content.ReadAsStringAsync();
        Assert.True(response.IsSuccessStatusCode, $"{(int)response.StatusCode} {body}");
        return JObject.Parse(body);
    }

    /// <summary>A job-botflow published to the given bots; with dataset rows, a one-column (Name) CSV dataset.</summary>
    public static Task<int> CreatePublished(HttpClient client, string name, int[] botIds, params string[] datasetRows) =>
        CreatePublished(client, name, botIds, true, datasetRows);

    public static async Task<int> CreatePublished(HttpClient client, string name, int[] botIds, bool withInput, params string[] datasetRows)
    {
        var job = await Read(await client.PostAsync("api/jobbotflows", Json(new JObject { ["name"] = name })));
        var jobId = (int)job["id"];
        // The dataset schema stands beside the zipped botflow, where RPA Central reads it.
        var schema = datasetRows.Length == 0 ? null : new JObject
        {
            ["DataSetSchema"] = new JObject
            {
                ["SourceType"] = 201,
                ["FieldDefinitions"] = new JArray(new JObject { ["Enabled"] = true, ["Length"] = 50, ["Name"] = "Name", ["Type"] = 10, ["Added"] = false })
            }
        };
        var content = await client.PutAsync($"api/botflows/{job["botflowContentId"]}", Json(Payload(schema, withInput)));
        Assert.Equal(HttpStatusCode.NoContent, content.StatusCode);
        if (datasetRows.Length > 0)
        {
            var csv = Path.Combine(Directory.CreateTempSubdirectory("rpac-dataset").FullName, "names.csv");
            File.WriteAllLines(csv, datasetRows.Prepend("Name"));
            var dataset = await client.PutAsync("api/jobbotflows/update-datasetfilepath", Json(new JObject { ["id"] = jobId, ["datasetFilePath"] = csv }));
            Assert.True(dataset.IsSuccessStatusCode, await dataset.Content.ReadAsStringAsync());
        }
        var bots = await client.PutAsync("api/jobbotflows/update-botflow-bots", Json(new JObject { ["botflowId"] = jobId, ["botIds"] = new JArray(botIds) }));
        Assert.Equal(HttpStatusCode.OK, bots.StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await client.PostAsync($"api/jobbotflows/{jobId}/publish?published=true", null)).StatusCode);
        return jobId;
    }

    /// <summary>Uploads a new botflow under a unique name and answers its id.</summary>
    public static async Task<int> Upload(HttpClient client, string name, JObject payload = null)
    {
        var response = await client.PostAsync("/api/botflows/" + name, Json(payload ?? Payload()));
        var body = await response.Content.ReadAsStringAsync();
        Assert.True(response.IsSuccessStatusCode, $"{response.StatusCode}: {body}");
        return (int)JObject.Parse(body)["botflowId"];
    }

    /// <summary>Creates a job-botflow, puts the botflow into its project (as the designer saves it) and answers both ids.</summary>
    public static async Task<(int JobId, int ProjectId)> CreateJobBotflow(HttpClient client, string name, JObject payload = null, string version = "1.0")
    {
        var created = await client.PostAsync("/api/jobbotflows", Json(new { name, description = "made by a test" }));
        var body = await created.Content.ReadAsStringAsync();
        Assert.True(created.StatusCode == System.Net.HttpStatusCode.Created, $"{created.StatusCode}: {body}");
        // The job-botflow names its botflow (project) as botflowContentId.
        var (jobId, projectId) = ((int)JObject.Parse(body)["id"], (int)JObject.Parse(body)["botflowContentId"]);
        var put = await client.PutAsync($"/api/botflows/{projectId}?strBotVersionNumber={version}&blnFirstSave=true", Json(payload ?? Payload()));
        Assert.True(put.IsSuccessStatusCode, $"{put.StatusCode}: {await put.Content.ReadAsStringAsync()}");
        return (jobId, projectId);
    }

    /// <summary>An enabled bot as the hub would have registered it (the bot tests join bots through the hub); answers its id.</summary>
    public static int AddEnabledBot(Microsoft.Extensions.Hosting.IHost host, string name)
    {
        using var scope = host.Services.CreateScope();
        var db = scope.ServiceProvider.GetRequiredService<FoxCentral.Infrastructure.DAL.FoxCentralContext>();
        var bot = new FoxCentral.Domain.Bot("botuser", name, "1.0.0", LicensedHostFixture.AdminUser, name, "RPADEV", FoxCentral.Domain.BotRoleType.Unattended)
        {
            AccessRequested = false,
            Enabled = true
        };
        db.Bots.Add(bot);
        db.SaveChanges();
        return bot.Id;
    }

    /// <summary>The project JSON inside a botflow payload as RPA Central answers it.</summary>
    public static string Unzip(string payload)
    {
        var json = JToken.Parse(payload);
        if (json.Type == JTokenType.String) json = JToken.Parse((string)json);
        using var gzip = new GZipStream(new MemoryStream(Convert.FromBase64String((string)json["Botflow"])), CompressionMode.Decompress);
        return new StreamReader(gzip).ReadToEnd();
    }
}
