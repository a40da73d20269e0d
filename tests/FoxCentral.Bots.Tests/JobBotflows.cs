using System.IO.Compression;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;
using NorroVex;

namespace FoxCentral.Bots.Tests;

/// <summary>A published job-botflow made through /api/jobbotflows and /api/botflows, run by the given bots.</summary>
internal static class JobBotflows
{
    public static StringContent Json(JToken body) => new(body.ToString(), Encoding.UTF8, "application/json");

    public static async Task<JObject> Read(HttpResponseMessage response)
    {
        var body = await response.Content.ReadAsStringAsync();
        Assert.True(response.IsSuccessStatusCode, $"{(int)response.StatusCode} {body}");
        return JObject.Parse(body);
    }

    /// <summary>Input Customer, output Total; with dataset rows, a one-column (Name) CSV dataset.</summary>
    public static Task<int> CreatePublished(HttpClient client, string name, int[] botIds, params string[] datasetRows) =>
        CreatePublished(client, name, botIds, true, datasetRows);

    public static async Task<int> CreatePublished(HttpClient client, string name, int[] botIds, bool withInput, params string[] datasetRows)
    {
        var job = await Read(await client.PostAsync("api/jobbotflows", Json(new JObject { ["name"] = name })));
        var jobId = (int)job["id"];
        var project = new JObject
        {
            ["Variables"] = new JArray(Variable("Customer", 1, "Acme", withInput, false), Variable("Total", 2, 0, false, true)),
            ["TaskGroups"] = new JArray(new JObject { ["Tasks"] = new JArray(new JObject { ["Actions"] = new JArray(new JObject()) }) })
        };
        var zipped = new MemoryStream();
        using (var gzip = new GZipStream(zipped, CompressionMode.Compress))
        {
            gzip.Write(Encoding.UTF8.GetBytes(project.ToString()));
        }
        // The dataset schema stands beside the zipped botflow, where RPA Central reads it.
        var payload = new JObject { ["Botflow"] = Convert.ToBase64String(zipped.ToArray()) };
        if (datasetRows.Length > 0)
        {
            payload["DataSetSchema"] = new JObject
            {
                ["SourceType"] = 201,
                ["FieldDefinitions"] = new JArray(new JObject { ["Enabled"] = true, ["Length"] = 50, ["Name"] = "Name", ["Type"] = 10, ["Added"] = false })
            };
        }
        var content = await client.PutAsync($"api/botflows/{job["botflowContentId"]}", Json(payload));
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

    private static JObject Variable(string name, int dataType, object value, bool input, bool output) => new()
    {
        [CVar.mstr_mstrVariableName] = name,
        [CVar.mstr_mvenmVariableDataType] = dataType,
        [CVar.mstr_mobjVariableValue] = JToken.FromObject(value),
        [CVar.mstr_mblnInputVariable] = input,
        [CVar.mstr_mblnOutputVariable] = output,
        [CVar.mstr_mvenmCulture] = (int)CVar.genmCulture.System,
    };
}
