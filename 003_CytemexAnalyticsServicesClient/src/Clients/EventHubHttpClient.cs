/*
 * Checks whether the event hub endpoint is reachable by sending a GET to the configured URI and
 * port under the default retry policy, then reduces the final response to a boolean. Each check
 * takes its own HttpClient from the factory and disposes it afterwards. Exceptions from sending or
 * from the retry policy are logged and reported as false rather than passed on to the caller.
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
    public class EventHubHttpClient : IEventHubHttpClient
    {
        private readonly IHttpClientFactory httpClientFactory;
        private readonly IHttpRetryStrategyFactory retryFactory;
        private readonly ILogger<EventHubHttpClient> logger;

        /// <summary>
        /// The logger is created once here and shared by every check.
        /// </summary>
        public EventHubHttpClient(IHttpClientFactory httpClientFactory, IHttpRetryStrategyFactory retryFactory, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(httpClientFactory), httpClientFactory);
            Guard.ArgumentNotNull(nameof(loggerFactory), loggerFactory);

            this.httpClientFactory = httpClientFactory;
            this.retryFactory = retryFactory;
            logger = loggerFactory.CreateLogger<EventHubHttpClient>();
        }

        public async Task<bool> CheckEventHubConnectivity()
        {
            logger.LogDebug("Starting event hub connectivity check");
            try
            {
                using (var httpClient = httpClientFactory.GetHttpClient())
                {
                    var httpResponseMessage = await retryFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Default).ExecuteAsync(async () =>
                    {
                        logger.LogDebug("Trying to send connectivity check request to blob storage");
                        // The request is built inside the delegate so that each retry attempt
                        // sends a fresh HttpRequestMessage, which HttpClient requires. Reading
                        // only the headers is enough because just the status code is used.
                        using (var requestMessage = new HttpRequestMessage
                        {
                            RequestUri = new Uri($"{EndPoints.EventHubUri}:{EndPoints.EventHubPort}"),
                            Method = new HttpMethod("GET")
                        })
                        {
                            logger.LogDebug("Sending connectivity check request to blob storage");
                            var responseMessage = await httpClient.SendAsync(requestMessage, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None).ConfigureAwait(false);
                            logger.LogInformation("Successfully sent connectivity check request to blob storage");

                            return responseMessage;
                        }
                    }).ConfigureAwait(false);

                    // The result is false only for 404, 410, 502 and 503. Any other reply,
                    // including 500 or 403, still shows the endpoint answered and yields true. For
                    // example, a 410 fails IsSuccessStatusCode and is in the list, so the result
                    // is false.
                    return httpResponseMessage.IsSuccessStatusCode == true
                        || !(httpResponseMessage.StatusCode == HttpStatusCode.NotFound
                        || httpResponseMessage.StatusCode == HttpStatusCode.Gone
                        || httpResponseMessage.StatusCode == HttpStatusCode.BadGateway
                        || httpResponseMessage.StatusCode == HttpStatusCode.ServiceUnavailable);
                }
            }
            catch (Exception e)
            {
                // This catches invalid URIs, network failures and any exception the retry policy
                // lets escape, so the method does not throw for these.
                logger.LogError(e, "Error verifying event hub connectivity.");
                return false;
            }
            finally
            {
                logger.LogDebug("Finished event hub connectivity check");
            }
        }
    }
}
