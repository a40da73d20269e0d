using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using AnalyticsApiStandIn;
using Cytemex.Analytics.Services.Client;
using Cytemex.Analytics.Services.Client.Services;
using Cytemex.Analytics.Services.Client.Utilities;
using Cytemex.Analytics.Services.Common;
using Cytemex.Analytics.Services.Common.Models;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Blob;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Cytemex.Analytics.Tests
{
    /// <summary>The client's jobs through the static WelbeVoServices, against the stand-ins.</summary>
    public class AnalyticsClientTests : IClassFixture<StandIns>
    {
        private readonly StandIns standIns;

        public AnalyticsClientTests(StandIns standIns) => this.standIns = standIns;

        [Fact]
        public async Task Initialize_registers_once_and_refuses_an_empty_product_type()
        {
            var first = await Initialize();
            // The isolation id is stored in "D" form, e.g. 8-4-4-4-12 hex digits with hyphens, so
            // the expected value is formatted the same way.
            Assert.Equal(first.IsolationId.ToString("D"), standIns.Storage.GetValue("IsolationId"));
            Assert.Equal(WellKnown.Region.AUS, standIns.Storage.GetValue("Region"));
            Assert.Equal(standIns.Api, standIns.Storage.GetValue("IssuingServer"));
            Assert.Equal("server-1", AnalyticsApi.Isolations[first.IsolationId].ClientId);

            // A second Initialize with the same storage gives back the same isolation rather than
            // registering a new one.
            Assert.Equal(first.IsolationId, (await Initialize()).IsolationId);
            // The empty second argument is the product type; it must be refused with
            // ArgumentException before anything is registered.
            await Assert.ThrowsAsync<ArgumentException>(() => WelbeVoServices.InitializeAsync(
                new CytemexProductInformation(new byte[] { 1 }, "", "farm", WellKnown.Region.AUS), standIns.Storage, new WelbeVoServicesConfiguration(standIns.Api)));
        }

        [Fact]
        public async Task RecordEvent_writes_encrypted_lines_under_the_isolation_folder()
        {
            var folder = Folder(await Initialize());
            var client = WelbeVoServices.GetClient();
            client.RecordEvent(new TestEvent("Started"));
            // An empty event type throws at once in the caller, so only the two valid events reach
            // the file.
            Assert.Throws<ArgumentException>(() => client.RecordEvent(new TestEvent("")));
            client.RecordEvent(new TestEvent("Stopped"));

            var file = await WrittenFile(folder);
            var decrypt = new EventDataEncryptionService(NullLoggerFactory.Instance);
            // Each line decrypts to a JSON object whose "Payload" is itself a JSON string, so the
            // line is parsed twice to reach eventType.
            var types = File.ReadAllLines(file).Select(line => (string)JObject.Parse((string)JObject.Parse(decrypt.Decrypt(line))["Payload"])["eventType"]);
            Assert.Equal(new[] { "Started", "Stopped" }, types);
            // Flushing empties the folder. WrittenFile's SingleOrDefault throws if a later test
            // with the same isolation finds two .nas files.
            await client.Flush();
        }

        [Fact]
        public async Task Flush_uploads_the_events_notifies_the_event_hub_and_deletes_the_file()
        {
            var isolation = await Initialize();
            var client = WelbeVoServices.GetClient();
            client.RecordEvent(new TestEvent("Started"));
            client.RecordEvent(new TestEvent("Stopped"));
            // After the two events are on disk, a third line is appended: Base64 of 40 zero bytes,
            // which does not decrypt to an event. The single-file and Started/Stopped assertions
            // below show that the flush drops it and still succeeds.
            File.AppendAllText(await WrittenFile(Folder(isolation)), Convert.ToBase64String(new byte[40]) + "\n");

            var result = await client.Flush();

            Assert.Equal((1, 0), (result.FlushedFileCount, result.RemainingFileCount));
            Assert.Empty(Directory.GetFiles(Folder(isolation), "*.nas"));
            var message = JArray.Parse(await new HttpClient().GetStringAsync(standIns.Hub + "/messages")).Last;
            Assert.Equal(isolation.IsolationId.ToString("D"), (string)message["publisher"]);
            // GetLeftPart(UriPartial.Path) strips the query, including any SAS token. The blob is
            // then read with azurite's development account credentials, which match the
            // devstoreaccount1 URL that StandIns sets up.
            var blob = new CloudBlockBlob(new Uri(new Uri((string)message["fileLocation"]).GetLeftPart(UriPartial.Path)), CloudStorageAccount.DevelopmentStorageAccount.Credentials);
            // The uploaded blob is a gzip-compressed JSON array of the events.
            using var reader = new StreamReader(new GZipStream(await blob.OpenReadAsync(), CompressionMode.Decompress));
            var events = JArray.Parse(reader.ReadToEnd()).Select(e => (string)JObject.Parse((string)e["Payload"])["eventType"]);
            Assert.Equal(new[] { "Started", "Stopped" }, events);
        }

        [Fact]
        public async Task A_failed_write_leaves_the_writer_running_for_the_next_events()
        {
            var folder = Folder(await Initialize());
            var client = WelbeVoServices.GetClient();
            // A file where the folder goes makes the first write fail.
            Directory.Delete(Directory.CreateDirectory(folder).FullName, true);
            File.WriteAllText(folder, "");
            client.RecordEvent(new TestEvent("Lost"));
            client.RecordEvent(new TestEvent("Started"));
            // This gives the writer time to attempt and fail its write before the blocking file is
            // removed.
            await Task.Delay(1000);
            File.Delete(folder);

            // WrittenFile needs a file of exactly two lines, so the writer must write again after
            // the failure for the test to pass.
            client.RecordEvent(new TestEvent("Stopped"));
            await WrittenFile(folder);
            var result = await client.Flush();

            Assert.Equal((1, 0), (result.FlushedFileCount, result.RemainingFileCount));
        }

        [Fact]
        public async Task GetNebulaAccessCode_fetches_stores_and_reuses_the_token_of_its_isolation()
        {
            var isolation = await Initialize();
            var token = await WelbeVoServices.GetNebulaAccessCode();
            Assert.Equal(AnalyticsApi.Isolations[isolation.IsolationId].AccessToken, token.AccessToken);
            // The stored value is serialized JSON, so the assertion only checks that the token
            // appears in it.
            Assert.Contains(token.AccessToken, standIns.Storage.GetValue("NebulaAccessToken"));
            Assert.Equal(token.AccessToken, (await WelbeVoServices.GetNebulaAccessCode()).AccessToken);

            // A stored token belonging to some other isolation must not be reused; the next call
            // has to fetch this isolation's own token again.
            standIns.Storage.SetValue("NebulaAccessToken", JsonConvert.SerializeObject(new NebulaAccessToken(Guid.NewGuid(), "other")));
            var fresh = await WelbeVoServices.GetNebulaAccessCode();
            Assert.Equal((isolation.IsolationId, AnalyticsApi.Isolations[isolation.IsolationId].AccessToken), (fresh.IsolationId, fresh.AccessToken));
        }

        [Fact]
        public async Task CheckConnectivity_reaches_the_api_and_not_the_fixed_storage_and_event_hub_hosts()
        {
            var result = await new ConnectivityUtil().CheckConnectivity(new ConnectivityUtilityConfiguration(standIns.Api));
            Assert.Equal((true, false, false), (result.NasApiConnected, result.BlobStorageConnected, result.EventHubConnected));
        }

        [Fact]
        public async Task Reset_clears_the_stored_state()
        {
            await Initialize();
            WelbeVoServices.Reset();
            // Every key name the client stores must read back as null, which
            // MemoryStorage.GetValue gives for a missing key.
            Assert.All(Constants.StorageKeys.AllKeyNames, key => Assert.Null(standIns.Storage.GetValue(key)));
            Assert.Equal(Guid.Empty, WelbeVoServices.IsolationId);
        }

        private Task<TalonInfo> Initialize() => WelbeVoServices.InitializeAsync(
            new RpaProductInformation(Convert.ToBase64String(new byte[] { 1, 2, 3 }), "server-1", WellKnown.Region.AUS),
            standIns.Storage,
            new WelbeVoServicesConfiguration(standIns.Api) { EventBufferSize = 2 });

        /// <summary>
        /// On Unix, .NET takes LocalApplicationData from XDG_DATA_HOME, which StandIns points into
        /// its temporary folder.
        /// </summary>
        private static string Folder(TalonInfo isolation) =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cytemex", "Talon", isolation.IsolationId.ToString());

        /// <summary>Waits for the background writer's file holding the two events.</summary>
        private static async Task<string> WrittenFile(string folder)
        {
            // There are up to 100 checks 100 ms apart, about 10 s in all. The delay runs only
            // after a check that did not return.
            for (var i = 0; i < 100; i++, await Task.Delay(100))
            {
                // SingleOrDefault throws rather than picking one if the folder holds more than one
                // .nas file.
                var file = Directory.Exists(folder) ? Directory.GetFiles(folder, "*.nas").SingleOrDefault() : null;
                // Requiring exactly two lines skips a file the writer has not finished.
                if (file != null && File.ReadAllLines(file).Length == 2)
                {
                    return file;
                }
            }

            throw new TimeoutException("no event file written");
        }

        /// <summary>
        /// The two overrides give every test event fixed product fields, so only the event type
        /// varies between events.
        /// </summary>
        private class TestEvent : AnalyticsEventData
        {
            public TestEvent(string eventType) : base(eventType)
            {
            }

            public override string ProductVersion { get; set; } = "1.0";

            public override string ProductId { get; set; } = WellKnown.ProductId.CytemexRPA;
        }
    }
}
