// Example: the analytics client's six jobs, in order, against the stand-ins on 127.0.0.1.
// Arguments: [api server] [event hub address]; defaults http://127.0.0.1:5080 and http://127.0.0.1:5081/analytics.
// The keys the client stores live in a JSON file under ANALYTICS_EXAMPLE_DIR (default: temp folder).
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Client;
using Cytemex.Analytics.Services.Client.Utilities;
using Cytemex.Analytics.Services.Common;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Models;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Blob;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

// The first argument is the API base address, and the second is the event hub address whose
// /messages is read in step 3.
var api = args.Length > 0 ? args[0] : "http://127.0.0.1:5080";
var hub = args.Length > 1 ? args[1] : "http://127.0.0.1:5081/analytics";
// The storage file lives in this folder; JsonFileStorage creates the folder if it is missing.
var folder = Environment.GetEnvironmentVariable("ANALYTICS_EXAMPLE_DIR") ?? Path.Combine(Path.GetTempPath(), "analytics-example");
var storage = new JsonFileStorage(Path.Combine(folder, "storage.json"));
var configuration = new WelbeVoServicesConfiguration(api) { EventBufferSize = 2 };
// The licence token is passed as Base64 of UTF-8 text.
var product = new RpaProductInformation(Convert.ToBase64String(Encoding.UTF8.GetBytes("licence api token")), "example-server", WellKnown.Region.AUS);

// Runs the action and prints whether it threw, showing the exception type and only the first line
// of its message.
void Refused(string what, Action action)
{
    try { action(); Console.WriteLine($"   {what}: not refused!"); }
    catch (Exception exception) { Console.WriteLine($"   {what}: refused ({exception.GetType().Name}: {exception.Message.Split('\n')[0]})"); }
}

Console.WriteLine("1. Initialise");
Refused("client before Initialize", () => WelbeVoServices.GetClient());
var first = await WelbeVoServices.InitializeAsync(product, storage, configuration);
Console.WriteLine($"   isolation {first.IsolationId}, region {first.Region}; stored: {string.Join(", ", storage.Keys)}");
// The second Initialize uses the same storage, and the two isolation ids are compared.
var second = await WelbeVoServices.InitializeAsync(product, storage, configuration);
Console.WriteLine($"   second Initialize reuses it: {second.IsolationId == first.IsolationId}");
Refused("empty product type", () => WelbeVoServices.Initialize(new CytemexProductInformation(new byte[] { 1 }, "", "farm", WellKnown.Region.AUS), storage, configuration));

Console.WriteLine("2. Record events");
var client = WelbeVoServices.GetClient();
client.RecordEvent(new ExampleEvent("RobotStarted") { Robot = "Bot 1" });
client.RecordEvent(new ExampleEvent("RobotStopped") { Robot = "Bot 1" });
Refused("event without a type", () => client.RecordEvent(new ExampleEvent("")));
// Events are looked for under LocalApplicationData\Cytemex\Talon\<isolation id>;
// SpecialFolderOption.Create makes the base folder if needed.
var isolationFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.Create), "Cytemex", "Talon", first.IsolationId.ToString());
FileInfo file = null;
// Polls for the first *.nas file up to 50 times, 200 ms apart, which is about ten seconds in all.
for (var i = 0; i < 50 && (file = new DirectoryInfo(isolationFolder).EnumerateFiles("*.nas").FirstOrDefault()) == null; i++)
{
    await Task.Delay(200);
}

Console.WriteLine($"   {file?.FullName}: {File.ReadAllLines(file.FullName).Length} encrypted lines");

Console.WriteLine("3. Flush");
// Appends a line that is Base64 but was never encrypted, so the flush meets it alongside the
// encrypted lines.
File.AppendAllText(file.FullName, Convert.ToBase64String(Encoding.UTF8.GetBytes("a line nobody encrypted")) + Environment.NewLine);
var result = await client.Flush();
Console.WriteLine($"   flushed {result.FlushedFileCount}, remaining {result.RemainingFileCount}; the unencrypted line was dropped");
var messages = JArray.Parse(await new HttpClient().GetStringAsync(hub + "/messages"));
var location = (string)messages.Last["fileLocation"];
Console.WriteLine($"   event hub got {location}");
// GetLeftPart(Path) drops the query string, and the blob is read with the development storage
// account's credentials.
var blob = new CloudBlockBlob(new Uri(new Uri(location).GetLeftPart(UriPartial.Path)), CloudStorageAccount.DevelopmentStorageAccount.Credentials);
await blob.FetchAttributesAsync();
// The buffer is sized from the blob's length, which is only known after FetchAttributesAsync.
var bytes = new byte[blob.Properties.Length];
await blob.DownloadToByteArrayAsync(bytes, 0);
// The blob is gzip-compressed, so it is decompressed and read as text.
using (var reader = new StreamReader(new GZipStream(new MemoryStream(bytes), CompressionMode.Decompress)))
{
    Console.WriteLine($"   blob holds: {reader.ReadToEnd()}");
}

Console.WriteLine("4. Access token");
var token = await WelbeVoServices.GetNebulaAccessCode();
var again = await WelbeVoServices.GetNebulaAccessCode();
Console.WriteLine($"   token {token.AccessToken}, reused: {again.AccessToken == token.AccessToken}");
// Overwrites the stored token with one for a random isolation id. The next call is then checked to
// return a new token for this isolation.
storage.SetValue("NebulaAccessToken", JsonConvert.SerializeObject(new NebulaAccessToken(Guid.NewGuid(), "another isolation's token")));
var fresh = await WelbeVoServices.GetNebulaAccessCode();
Console.WriteLine($"   a stored token of another isolation is replaced: {fresh.IsolationId == first.IsolationId && fresh.AccessToken != token.AccessToken}");

Console.WriteLine("5. Connectivity check (the storage and event hub hosts are fixed in the code)");
// Both checks run at once; the second targets port 9 on the local host.
var checks = await Task.WhenAll(
    new ConnectivityUtil().CheckConnectivity(new ConnectivityUtilityConfiguration(api) { IsolationId = first.IsolationId, ClientId = product.ClientId }),
    new ConnectivityUtil().CheckConnectivity(new ConnectivityUtilityConfiguration("http://127.0.0.1:9")));
Console.WriteLine($"   {api}: {checks[0]}");
Console.WriteLine($"   wrong address http://127.0.0.1:9: {checks[1]}");

Console.WriteLine("6. Reset");
// After Reset, the remaining key count and IsolationId are printed.
WelbeVoServices.Reset();
Console.WriteLine($"   stored keys left: {storage.Keys.Count()}, isolation id now {WelbeVoServices.IsolationId}");
// This Reset is given the storage explicitly.
WelbeVoServices.Reset(storage);
Console.WriteLine("   a second reset of the empty storage does no harm");

/// <summary>The caller's store of the client's keys: one JSON file.</summary>
internal class JsonFileStorage : IStorageProvider
{
    /// <summary>
    /// Every operation reads the whole file and, where it changes anything, writes it back; nothing
    /// is kept in memory between calls.
    /// </summary>
    private readonly string path;

    public JsonFileStorage(string path)
    {
        this.path = path;
        Directory.CreateDirectory(Path.GetDirectoryName(path));
    }

    public IEnumerable<string> Keys => Read().Keys;

    public void SetValue(string keyName, string value)
    {
        var values = Read();
        values[keyName] = value;
        Write(values);
    }

    /// <summary>
    /// A missing key gives null.
    /// </summary>
    public string GetValue(string keyName) => Read().TryGetValue(keyName, out var value) ? value : null;

    /// <summary>
    /// The file is rewritten even when the key was not there, and false is returned.
    /// </summary>
    public bool DeleteValue(string keyName)
    {
        var values = Read();
        var removed = values.Remove(keyName);
        Write(values);
        return removed;
    }

    /// <summary>
    /// Leaves an empty JSON object rather than removing the file.
    /// </summary>
    public bool DeleteAll()
    {
        Write(new Dictionary<string, string>());
        return true;
    }

    /// <summary>
    /// A missing file reads as an empty dictionary.
    /// </summary>
    private Dictionary<string, string> Read() =>
        File.Exists(path) ? JsonConvert.DeserializeObject<Dictionary<string, string>>(File.ReadAllText(path)) : new Dictionary<string, string>();

    private void Write(Dictionary<string, string> values) => File.WriteAllText(path, JsonConvert.SerializeObject(values));
}

internal class ExampleEvent : AnalyticsEventData
{
    public ExampleEvent(string eventType) : base(eventType)
    {
    }

    public string Robot { get; set; }

    /// <summary>
    /// These defaults apply to every ExampleEvent unless a caller sets them.
    /// </summary>
    public override string ProductVersion { get; set; } = "1.0";

    public override string ProductId { get; set; } = WellKnown.ProductId.CytemexRPA;
}
