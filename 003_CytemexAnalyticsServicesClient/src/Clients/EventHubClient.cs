/*
 * Publishes a file location to an event hub over HTTP. The URL is wrapped in a message, serialized
 * to JSON and POSTed to the publisher address carried by the SAS token response, with the token in
 * the Authorization header. Sending runs through the default retry policy, and whatever response
 * the policy ends with is checked afterwards. A non-success status becomes an ApiException
 * carrying the numeric status and the reason phrase.
 */
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.DTOs.ApiClient;
using Cytemex.Analytics.Services.Common.Exceptions;
using Cytemex.Analytics.Services.Common.Models;
using Cytemex.Analytics.Services.Common.Strategies;

using Newtonsoft.Json;
using Cytemex.Analytics.Services.Client.Extensions;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Client.Clients
{
    public class EventHubClient : IEventHubClient
    {
        /// <summary>
        /// This is the Authorization scheme. The token value is stripped of this word and a
        /// following space before being paired with it again, so the header never holds the word
        /// twice.
        /// </summary>
        private const string SasScheme = "SharedAccessSignature";
        private readonly IHttpRetryStrategyFactory retryFactory;
        private readonly IHttpClientFactory httpClientFactory;
        private readonly ILogger<EventHubClient> logger;

        public EventHubClient(IHttpClientFactory httpClientFactory, IHttpRetryStrategyFactory retryFactory, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(httpClientFactory), httpClientFactory);
            Guard.ArgumentNotNull(nameof(retryFactory), retryFactory);

            this.httpClientFactory = httpClientFactory;
            this.retryFactory = retryFactory;

            logger = loggerFactory.CreateLogger<EventHubClient>();
        }

        /// <summary>
        /// Both the URL and the token response must be present. An empty or whitespace URL, or a
        /// null token response, fails before any network call is made.
        /// </summary>
        public async Task NotifyEventHubWithRetry(string url, SasTokenResponse sasToken)
        {
            logger.LogDebug("Start notifying EventHub");
            Guard.ArgumentNotNullOrWhiteSpace(nameof(url), url);
            Guard.ArgumentNotNull(nameof(sasToken), sasToken);

            var message = new EventHubMessage
            {
                FileLocation = url
            };

            var httpClient = httpClientFactory.GetHttpClient();

            var httpResponseMessage = await retryFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Default).ExecuteAsync(async () => 
            {
                logger.LogDebug("Trying to send message to event hub");
 
                // A new request is created for each attempt because an HttpRequestMessage can only
                // be sent once, and sending the same instance again would throw.
                using (var requestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(sasToken.EventHubPublisherAddress),
                    Method = new HttpMethod("POST")
                })
                {
                    requestMessage.Headers.Accept.Add(MediaTypeWithQualityHeaderValue.Parse("application/json"));
                    // For example, an EventHubSasToken of "SharedAccessSignature abc" and a plain
                    // "abc" both yield the header "SharedAccessSignature abc". Replace removes
                    // every occurrence of the prefix, not only a leading one.
                    requestMessage.Headers.Authorization = new AuthenticationHeaderValue(SasScheme, sasToken.EventHubSasToken.Replace("SharedAccessSignature ", string.Empty));

                    var requestBody = JsonConvert.SerializeObject(message);
                    requestMessage.Content = new StringContent(requestBody);

                    logger.LogDebug("Sending message to event hub");
                    var responseMessage = await httpClient.SendAsync(requestMessage, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None).ConfigureAwait(false);
                    logger.LogDebug("Successfully sent message to event hub");
 
                    return responseMessage;
                }
            }).ConfigureAwait(false);
            
            // The final response is disposed whether it succeeded or the exception below is
            // thrown.
            using (httpResponseMessage)
            {
                if (!httpResponseMessage.IsSuccessStatusCode)
                {
                    logger.LogError("Failed to send event hub message: " + httpResponseMessage.ReasonPhrase);
                    throw new ApiException("Failed to send event hub message", (int)httpResponseMessage.StatusCode, httpResponseMessage.ReasonPhrase, null, null);
                }
            }
        }
    }
}
