/*
 * Checks whether the blob storage endpoint is reachable by sending a GET to the configured URI and
 * port through the default retry policy, then turns the final response into a boolean. Each check
 * takes a fresh HttpClient from the factory and disposes it when the check ends. Any exception is
 * logged and turned into false, including one the retry policy lets escape after its last attempt,
 * so callers never see it thrown.
 */
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client.Extensions;
using Cytemex.Analytics.Services.Client.Validators;
using static Cytemex.Analytics.Services.Common.Constants;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Strategies;

using System;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Client.Clients
{
    public class BlobStorageHttpClient : IBlobStorageHttpClient
    {
        private readonly IHttpClientFactory httpClientFactory;
        private readonly IHttpRetryStrategyFactory retryFactory;
        private ILogger<BlobStorageHttpClient> logger;

        /// <summary>
        /// All three dependencies are required. The logger is created once here and reused for
        /// every check.
        /// </summary>
        public BlobStorageHttpClient(IHttpClientFactory httpClientFactory, IHttpRetryStrategyFactory retryFactory, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(httpClientFactory), httpClientFactory);
            Guard.ArgumentNotNull(nameof(retryFactory), retryFactory);
            Guard.ArgumentNotNull(nameof(loggerFactory), loggerFactory);

            this.httpClientFactory = httpClientFactory;
            this.retryFactory = retryFactory;

            logger = loggerFactory.CreateLogger<BlobStorageHttpClient>();
        }
        public async Task<bool> CheckBlobStorageConnectivity()
        {
            logger.LogInformation("Starting blob storage connectivity check");
            try
            {
                using (var httpClient = httpClientFactory.GetHttpClient())
                {
                    var httpResponseMessage = await retryFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Default).ExecuteAsync(async () =>
                    {
                        logger.LogInformation("Trying to send connectivity check request to blob storage");
                        // The request is built inside the retried delegate because an
                        // HttpRequestMessage can only be sent once, so every attempt needs its own
                        // instance. ResponseHeadersRead lets the call return as soon as the
                        // headers arrive, since only the status code is inspected.
                        using (var requestMessage = new HttpRequestMessage
                        {
                            RequestUri = new Uri($"{EndPoints.BlobStorageUri}:{EndPoints.BlobStoragePort}"),
                            Method = new HttpMethod("GET")
                        })
                        {
                            logger.LogInformation("Sending connectivity check request to blob storage");
                            var responseMessage = await httpClient.SendAsync(requestMessage, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None).ConfigureAwait(false);
                            logger.LogInformation("Successfully sent connectivity check request to blob storage");

                            return responseMessage;
                        }
                    }).ConfigureAwait(false);

                    // Only 404, 410, 502 and 503 count as unreachable, and any other status, even
                    // an error, means something answered. For example, a 401 gives
                    // IsSuccessStatusCode false but is not in the list, so the result is true,
                    // while a 503 is in the list and gives false.
                    return httpResponseMessage.IsSuccessStatusCode == true
                        || !(httpResponseMessage.StatusCode == HttpStatusCode.NotFound
                        || httpResponseMessage.StatusCode == HttpStatusCode.Gone
                        || httpResponseMessage.StatusCode == HttpStatusCode.BadGateway
                        || httpResponseMessage.StatusCode == HttpStatusCode.ServiceUnavailable);
                }
            }
            catch (Exception e)
            {
                logger.LogError(e, "Error verifying blob storage connectivity.");
                return false;
            }
            finally
            {
                logger.LogInformation("Finished blob storage connectivity check");
            }
        }
    }
}
