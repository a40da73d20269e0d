// Stand-in for the analytics API (routes under {ApiServer}/api/Isolation... and /api/ping) that
// 003's NasSdkHttpClient calls. It registers isolation ids with the RSA public key given, checks
// the "sig"/"se" request signatures with that key, issues a container SAS for the blob storage
// (azurite) and a SAS for the event hub stand-in, issues access tokens and echoes pings.
// Settings (command line --Name value or environment): Blob (account endpoint, e.g.
// http://127.0.0.1:10000/devstoreaccount1), BlobAccount and BlobKey (azurite's account by default),
// Container, EventHub (hub address of the event hub stand-in), EventHubKeyName, EventHubKey.
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Auth;
using Microsoft.Azure.Storage.Blob;
using Microsoft.Extensions.Configuration;

namespace AnalyticsApiStandIn
{
    public class Isolation
    {
        public Guid IsolationId { get; set; }
        public string ProductType { get; set; }
        public string ClientId { get; set; }
        public string Region { get; set; }
        public string PublicKey { get; set; }
        public byte[] License { get; set; }
        public string AccessToken { get; set; }
    }

    public static class AnalyticsApi
    {
        public static ConcurrentDictionary<Guid, Isolation> Isolations { get; } = new ConcurrentDictionary<Guid, Isolation>();

        public static void Main(string[] args) => Create(args).Run();

        public static WebApplication Create(string[] args)
        {
            var builder = WebApplication.CreateBuilder(args);
            var config = builder.Configuration;
            var app = builder.Build();

            app.MapGet("/api/ping", (Guid requestId) => Results.Json(new { requestId }));

            app.MapPut("/api/Isolation", async (HttpRequest request) =>
            {
                var isolation = await ReadIsolation(request);
                if (isolation == null || string.IsNullOrWhiteSpace(isolation.Region))
                {
                    return Results.BadRequest();
                }

                isolation.IsolationId = Guid.NewGuid();
                Isolations[isolation.IsolationId] = isolation;
                return Results.Json(Info(isolation));
            });

            app.MapPut("/api/Isolation/{id:guid}", async (Guid id, HttpRequest request) =>
            {
                if (Check(id, request) is IResult refused)
                {
                    return refused;
                }

                var update = await ReadIsolation(request);
                if (update == null)
                {
                    return Results.BadRequest();
                }

                var isolation = Isolations[id];
                isolation.ProductType = update.ProductType;
                isolation.ClientId = update.ClientId;
                isolation.PublicKey = update.PublicKey;
                isolation.License = update.License;
                return Results.Json(Info(isolation));
            });

            app.MapGet("/api/Isolation/{id:guid}/SasToken", async (Guid id, HttpRequest request) =>
            {
                if (Check(id, request) is IResult refused)
                {
                    return refused;
                }

                // Without BlobAccount/BlobKey the storage emulator's development account signs.
                var credentials = config["BlobKey"] == null
                    ? CloudStorageAccount.DevelopmentStorageAccount.Credentials
                    : new StorageCredentials(Required(config, "BlobAccount"), config["BlobKey"]);
                var storage = new CloudStorageAccount(credentials, new Uri(Required(config, "Blob")), null, null, null);
                var container = storage.CreateCloudBlobClient().GetContainerReference(config["Container"] ?? "talon");
                await container.CreateIfNotExistsAsync();
                var expiry = DateTimeOffset.UtcNow.AddHours(1);
                var blobSas = container.GetSharedAccessSignature(new SharedAccessBlobPolicy
                {
                    Permissions = SharedAccessBlobPermissions.Create | SharedAccessBlobPermissions.Write,
                    SharedAccessExpiryTime = expiry,
                });

                var publisher = Required(config, "EventHub").TrimEnd('/') + "/publishers/" + id.ToString("D");
                var resource = Uri.EscapeDataString(publisher);
                var se = expiry.ToUnixTimeSeconds().ToString();
                using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(Required(config, "EventHubKey")));
                var sig = Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(resource + "\n" + se)));
                var keyName = config["EventHubKeyName"] ?? "send";

                return Results.Json(new
                {
                    storageSasToken = container.Uri + blobSas,
                    eventHubSasToken = $"SharedAccessSignature sr={resource}&sig={Uri.EscapeDataString(sig)}&se={se}&skn={keyName}",
                    eventHubPublisherAddress = publisher + "/messages",
                });
            });

            app.MapGet("/api/Isolation/{id:guid}/accessToken", (Guid id, HttpRequest request) =>
            {
                if (Check(id, request) is IResult refused)
                {
                    return refused;
                }

                var isolation = Isolations[id];
                isolation.AccessToken = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32));
                return Results.Json(new { isolationId = id, accessToken = isolation.AccessToken });
            });

            return app;
        }

        private static object Info(Isolation isolation) =>
            new { isolationId = isolation.IsolationId, region = isolation.Region, publicKey = isolation.PublicKey };

        private static string Required(IConfiguration config, string name) =>
            config[name] ?? throw new InvalidOperationException($"Setting '{name}' is required.");

        /// <summary>Reads a registration or update body; null when a field is missing or the key is no RSA key.</summary>
        private static async Task<Isolation> ReadIsolation(HttpRequest request)
        {
            try
            {
                var body = await JsonDocument.ParseAsync(request.Body);
                string Text(string name) => body.RootElement.TryGetProperty(name, out var value) && value.ValueKind == JsonValueKind.String ? value.GetString() : null;
                var isolation = new Isolation
                {
                    ProductType = Text("productType"),
                    ClientId = Text("clientId"),
                    Region = Text("region"),
                    PublicKey = Text("publicKey"),
                    License = body.RootElement.GetProperty("license").GetBytesFromBase64(),
                };
                using (ImportKey(isolation.PublicKey))
                {
                }

                return string.IsNullOrWhiteSpace(isolation.ProductType) || string.IsNullOrWhiteSpace(isolation.ClientId) ? null : isolation;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Refuses unknown ids (404) and requests whose "sig" is not the SHA-256 RSA signature of
        /// "{path}?se={se}" by the isolation's key, or whose "se" (UTC ticks) has passed (401).
        /// </summary>
        private static IResult Check(Guid id, HttpRequest request)
        {
            if (!Isolations.TryGetValue(id, out var isolation))
            {
                return Results.NotFound();
            }

            string se = request.Query["se"], sig = request.Query["sig"];
            try
            {
                using var rsa = ImportKey(isolation.PublicKey);
                if (long.TryParse(se, out var ticks) && ticks > DateTime.UtcNow.Ticks &&
                    rsa.VerifyData(Encoding.UTF8.GetBytes(request.Path.Value + "?se=" + se), Convert.FromBase64String(sig ?? string.Empty), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
                {
                    return null;
                }
            }
            catch (FormatException)
            {
            }

            return Results.Unauthorized();
        }

        /// <summary>Reads the &lt;RSAKeyValue&gt; XML the client sends its public key in.</summary>
        private static RSA ImportKey(string xml)
        {
            var root = XElement.Parse(xml);
            byte[] Field(string name) => Convert.FromBase64String(root.Element(name)?.Value ?? throw new FormatException(name + " missing"));
            var rsa = RSA.Create();
            rsa.ImportParameters(new RSAParameters { Modulus = Field("Modulus"), Exponent = Field("Exponent") });
            return rsa;
        }
    }
}
