// Stand-in for the event hub that 003's EventHubClient posts uploaded file locations to
// (POST {hub}/publishers/{publisher}/messages with a "SharedAccessSignature" header).
// It checks the SAS (HMAC-SHA256 of "{sr}\n{se}" with the shared key, key name, expiry, and that
// the request address lies under sr), records each message and lists them at GET {hub}/messages.
// Settings (command line --Name value or environment): Hub (name, default "analytics"),
// EventHubKeyName (default "send"), EventHubKey (the key the analytics API stand-in signs with).
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.Extensions;
using Microsoft.Extensions.Configuration;

namespace EventHubStandIn
{
    public class EventHubMessage
    {
        public string Publisher { get; set; }
        public string FileLocation { get; set; }
    }

    public static class EventHub
    {
        public static void Main(string[] args) => Create(args).Run();

        public static WebApplication Create(string[] args)
        {
            var builder = WebApplication.CreateBuilder(args);
            var config = builder.Configuration;
            var app = builder.Build();
            var hub = "/" + (config["Hub"] ?? "analytics");
            var key = config["EventHubKey"] ?? throw new InvalidOperationException("Setting 'EventHubKey' is required.");
            var keyName = config["EventHubKeyName"] ?? "send";
            var messages = new ConcurrentQueue<EventHubMessage>();

            // The real event hub has no such read route over REST and delivers events to consumers
            // through its own receive protocols; this list exists only in the stub.
            app.MapGet(hub + "/messages", () => Results.Json(messages.ToArray()));

            app.MapPost(hub + "/publishers/{publisher}/messages", async (string publisher, HttpRequest request) =>
            {
                if (!Authorized(request, key, keyName))
                {
                    return Results.Unauthorized();
                }

                try
                {
                    // The real event hub accepts any body as the message bytes, while this stub
                    // only accepts a JSON object with a non-empty string "fileLocation" and
                    // answers 400 to anything else.
                    var body = await JsonDocument.ParseAsync(request.Body);
                    var location = body.RootElement.GetProperty("fileLocation").GetString();
                    if (string.IsNullOrWhiteSpace(location))
                    {
                        return Results.BadRequest();
                    }

                    messages.Enqueue(new EventHubMessage { Publisher = publisher, FileLocation = location });
                    return Results.StatusCode(StatusCodes.Status201Created);
                }
                catch (Exception exception) when (exception is JsonException || exception is InvalidOperationException || exception is System.Collections.Generic.KeyNotFoundException)
                {
                    return Results.BadRequest();
                }
            });

            return app;
        }

        private static bool Authorized(HttpRequest request, string key, string keyName)
        {
            const string scheme = "SharedAccessSignature ";
            string header = request.Headers.Authorization;
            if (header == null || !header.StartsWith(scheme, StringComparison.Ordinal))
            {
                return false;
            }

            var fields = header.Substring(scheme.Length).Split('&')
                .Select(part => part.Split('=', 2))
                .Where(pair => pair.Length == 2)
                .GroupBy(pair => pair[0])
                .ToDictionary(group => group.Key, group => group.First()[1]);
            if (!fields.TryGetValue("sr", out var sr) || !fields.TryGetValue("sig", out var sig) ||
                !fields.TryGetValue("se", out var se) || !fields.TryGetValue("skn", out var skn) ||
                skn != keyName || !long.TryParse(se, out var expiry) || expiry <= DateTimeOffset.UtcNow.ToUnixTimeSeconds() ||
                !request.GetEncodedUrl().StartsWith(Uri.UnescapeDataString(sr), StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(key));
            var expected = hmac.ComputeHash(Encoding.UTF8.GetBytes(sr + "\n" + se));
            try
            {
                return CryptographicOperations.FixedTimeEquals(expected, Convert.FromBase64String(Uri.UnescapeDataString(sig)));
            }
            catch (FormatException)
            {
                return false;
            }
        }
    }
}
