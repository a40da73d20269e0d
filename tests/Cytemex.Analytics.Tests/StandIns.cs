/*
 * Shared xUnit fixture that starts the three services the client talks to and points the client's
 * file locations into one temporary folder. InitializeAsync first sets the environment variables,
 * then starts azurite as a node process, then starts the event hub in process, and last the API.
 * The API is given the blob and hub addresses and the same random event hub key as the hub.
 * InitializeAsync returns only once azurite's blob port accepts connections. DisposeAsync stops
 * the services in reverse order and deletes the folder. MemoryStorage stands in for the caller's
 * key store.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading.Tasks;
using AnalyticsApiStandIn;
using Cytemex.Analytics.Services.Common.Contracts;
using EventHubStandIn;
using Microsoft.AspNetCore.Builder;
using Xunit;

namespace Cytemex.Analytics.Tests
{
    /// <summary>
    /// Starts azurite (npm, installed into stubs/Azurite when missing), the event hub and the
    /// analytics API stand-ins on free 127.0.0.1 ports, with the client's data folder and the
    /// DPAPI stand-in's keys in a temporary folder.
    /// </summary>
    public sealed class StandIns : IAsyncLifetime
    {
        /// <summary>
        /// A new GUID per fixture keeps concurrent test runs out of each other's folders.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), "analytics-tests-" + Guid.NewGuid().ToString("N"));
        private Process azurite;
        private WebApplication hub;
        private WebApplication api;

        public string Api { get; private set; }

        public string Hub { get; private set; }

        public string Blob { get; private set; }

        public MemoryStorage Storage { get; } = new MemoryStorage();

        public async Task InitializeAsync()
        {
            // The data folder is created before any client code runs. On Unix,
            // LocalApplicationData then resolves under it.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Directory.CreateDirectory(Path.Combine(folder, "data")).FullName);
            Environment.SetEnvironmentVariable("PROTECTED_DATA_KEY_DIR", Path.Combine(folder, "keys"));

            // From a build output folder such as
            // tests/Cytemex.Analytics.Tests/bin/<configuration>/<framework>/, five levels up reach
            // the folder that holds tests and stubs.
            var azuriteFolder = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/Azurite"));
            var azuriteBlob = Path.Combine(azuriteFolder, "node_modules/azurite/dist/src/blob/main.js");
            if (!File.Exists(azuriteBlob))
            {
                // The install runs only when azurite's blob entry point is missing, and the
                // fixture waits for it to finish before starting node.
                Process.Start("npm", new[] { "install", "--prefix", azuriteFolder, "--no-audit", "--no-fund" }).WaitForExit();
            }

            var blobPort = FreePort();
            // --skipApiVersionCheck lets azurite accept storage client API versions newer than it
            // knows. --location keeps its data inside the temporary folder.
            azurite = Process.Start(new ProcessStartInfo("node", new[] { azuriteBlob, "--blobHost", "127.0.0.1", "--blobPort", blobPort.ToString(), "--location", Path.Combine(folder, "azurite"), "--silent", "--skipApiVersionCheck" }) { RedirectStandardOutput = true });
            // devstoreaccount1 is azurite's default account, whose well-known key is what
            // CloudStorageAccount.DevelopmentStorageAccount carries.
            Blob = $"http://127.0.0.1:{blobPort}/devstoreaccount1";

            // The same random key is passed to both the hub and the API.
            var key = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32));
            Hub = $"http://127.0.0.1:{FreePort()}";
            hub = EventHub.Create(new[] { "--urls", Hub, "--EventHubKey", key, "--Logging:LogLevel:Default", "Warning" });
            await hub.StartAsync();
            // The hub listens at its root URL, but the API and the tests address it under
            // /analytics, e.g. Hub + "/messages" in the flush test.
            Hub += "/analytics";

            Api = $"http://127.0.0.1:{FreePort()}";
            api = AnalyticsApi.Create(new[] { "--urls", Api, "--Blob", Blob, "--EventHub", Hub, "--EventHubKey", key, "--Logging:LogLevel:Default", "Warning" });
            await api.StartAsync();

            // Starting the process does not mean azurite is listening, so the port is polled up to
            // 100 times 200 ms apart, about 20 s. Azurite was started before the hub and the API,
            // so its start-up overlaps theirs.
            for (var i = 0; !Listens(blobPort); i++)
            {
                Assert.True(i < 100, "azurite did not start");
                await Task.Delay(200);
            }
        }

        public async Task DisposeAsync()
        {
            await api.StopAsync();
            await hub.StopAsync();
            // Killing the whole process tree and waiting for exit stops node before its data
            // folder is deleted below.
            azurite.Kill(entireProcessTree: true);
            azurite.WaitForExit();
            Directory.Delete(folder, recursive: true);
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private static bool Listens(int port)
        {
            try
            {
                using var client = new TcpClient();
                // A refused connection raises SocketException, which means azurite is not
                // listening yet.
                client.Connect(IPAddress.Loopback, port);
                return true;
            }
            catch (SocketException)
            {
                return false;
            }
        }
    }

    /// <summary>The caller's store of the client's keys.</summary>
    public class MemoryStorage : IStorageProvider
    {
        /// <summary>
        /// A concurrent dictionary lets calls from different threads read and write keys without a
        /// lock.
        /// </summary>
        private readonly ConcurrentDictionary<string, string> values = new ConcurrentDictionary<string, string>();

        public void SetValue(string keyName, string value) => values[keyName] = value;

        /// <summary>
        /// A missing key gives null; the Reset test relies on this for every cleared key.
        /// </summary>
        public string GetValue(string keyName) => values.TryGetValue(keyName, out var value) ? value : null;

        public bool DeleteValue(string keyName) => values.TryRemove(keyName, out _);

        /// <summary>
        /// Clearing the dictionary cannot fail, so this always reports true.
        /// </summary>
        public bool DeleteAll()
        {
            values.Clear();
            return true;
        }
    }
}
