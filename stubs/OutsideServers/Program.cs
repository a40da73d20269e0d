// Stand-in for the three outside HTTP servers RPA Central calls (015's LicenseServiceClient,
// StateValidationClient and NwcClient), serving all three on 127.0.0.1 (port 5090 unless --urls
// says otherwise):
// - the licence API, which always refuses: the authentication request (a POST whose JSON body
//   carries ProductKey, as ApiKeyRequest sends, on whatever AuthenticationEndpoint path) answers
//   401 for every product key and 400 when it carries none; every other licence endpoint answers
//   403. It never answers 5xx/408/429 (which the client retries), makes no key and has no setting
//   that makes it accept.
// - the NWC callback receiver: POST /nwc/{anything} (a job instance's NwcCallbackUri) answers 200
//   and records body, query and x-ntx-correlation-id; GET /nwc/received reads them back.
// - the state validation endpoint: POST /api/state (StateValidationEndpoint "api/state") answers
//   200 and records the body; GET /api/state/received reads them back.
// GET /licence/received lists the licence requests refused so far.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;

namespace OutsideServersStandIn
{
    public class ReceivedRequest
    {
        public DateTime Time { get; set; }
        public string Method { get; set; }
        public string Path { get; set; }
        public string Query { get; set; }
        public string CorrelationId { get; set; }
        public string Body { get; set; }
        public int Status { get; set; }
    }

    public static class OutsideServers
    {
        public const string DefaultUrl = "http://127.0.0.1:5090";

        public static void Main(string[] args) => Create(args).Run();

        public static WebApplication Create(string[] args)
        {
            var builder = WebApplication.CreateBuilder(args);
            if (string.IsNullOrEmpty(builder.Configuration["urls"]))
            {
                builder.WebHost.UseUrls(DefaultUrl);
            }

            var app = builder.Build();
            var nwc = new ConcurrentQueue<ReceivedRequest>();
            var state = new ConcurrentQueue<ReceivedRequest>();
            var licence = new ConcurrentQueue<ReceivedRequest>();

            app.MapPost("/nwc/{**callback}", async (HttpRequest request) =>
                Results.Ok(await Record(nwc, request, StatusCodes.Status200OK)));
            app.MapGet("/nwc/received", () => Results.Json(nwc.ToArray()));

            app.MapPost("/api/state", async (HttpRequest request) =>
                Results.Ok(await Record(state, request, StatusCodes.Status200OK)));
            app.MapGet("/api/state/received", () => Results.Json(state.ToArray()));

            app.MapGet("/licence/received", () => Results.Json(licence.ToArray()));

            // Everything else is the licence API, which refuses (also paths ending like a file name,
            // e.g. the version map's ".../RPAC/1.0.0").
            app.MapFallback("{**path}", async (HttpRequest request) =>
            {
                var status = StatusCodes.Status403Forbidden;
                string productKey = null;
                var body = await ReadBody(request);
                if (request.Method == HttpMethods.Post && TryGetProductKey(body, out productKey))
                {
                    status = string.IsNullOrWhiteSpace(productKey)
                        ? StatusCodes.Status400BadRequest
                        : StatusCodes.Status401Unauthorized;
                }

                await Record(licence, request, status, body);
                return Results.Problem(
                    statusCode: status,
                    title: status == StatusCodes.Status403Forbidden
                        ? "This licence service grants nothing."
                        : status == StatusCodes.Status400BadRequest ? "No product key was given." : "The product key is not valid.");
            });

            return app;
        }

        private static bool TryGetProductKey(string body, out string productKey)
        {
            productKey = null;
            try
            {
                using var document = JsonDocument.Parse(body);
                if (document.RootElement.ValueKind != JsonValueKind.Object)
                {
                    return false;
                }

                var property = document.RootElement.EnumerateObject()
                    .FirstOrDefault(p => string.Equals(p.Name, "ProductKey", StringComparison.OrdinalIgnoreCase));
                if (property.Value.ValueKind == JsonValueKind.Undefined)
                {
                    return false;
                }

                productKey = property.Value.ValueKind == JsonValueKind.String ? property.Value.GetString() : null;
                return true;
            }
            catch (JsonException)
            {
                return false;
            }
        }

        private static async Task<string> ReadBody(HttpRequest request)
        {
            using var reader = new StreamReader(request.Body);
            return await reader.ReadToEndAsync();
        }

        private static async Task<ReceivedRequest> Record(ConcurrentQueue<ReceivedRequest> queue, HttpRequest request, int status, string body = null)
        {
            var received = new ReceivedRequest
            {
                Time = DateTime.UtcNow,
                Method = request.Method,
                Path = request.Path.Value,
                Query = request.QueryString.Value,
                CorrelationId = request.Headers["x-ntx-correlation-id"].FirstOrDefault(),
                Body = body ?? await ReadBody(request),
                Status = status
            };
            queue.Enqueue(received);
            return received;
        }
    }
}
