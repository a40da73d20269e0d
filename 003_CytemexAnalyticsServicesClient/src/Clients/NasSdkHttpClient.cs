/*
 * Calls a remote NAS API over HTTP to register or update an isolation, fetch a SAS token or a
 * nebula access token for an isolation id, and ping the API for connectivity. Each public method
 * validates its input, builds a relative path, and for signed calls gets signature settings and a
 * signature from the provider, which become the "sig" and "se" query parameters. BuildRequestUri
 * joins the configured ApiUrl, the path and the escaped query string. PutIsolationAsync or
 * GetAsync then send the request through an exponential retry policy, merge the response headers,
 * throw on a failure status and deserialize the body through ReadObjectResponseAsync.
 */
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client.Extensions;
using Cytemex.Analytics.Services.Client.Factories;
using Cytemex.Analytics.Services.Client.Validators;
using static Cytemex.Analytics.Services.Common.Constants;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.DTOs.ApiClient;
using Cytemex.Analytics.Services.Common.Exceptions;
using Cytemex.Analytics.Services.Common.Strategies;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Client.Clients
{
    public class NasSdkHttpClient : INasSdkHttpClient
    {
        /// <summary>
        /// Supplies SdkSettings.ApiUrl, the base every request URL starts with; the relative path
        /// is appended right after it with no separator added, so any slash must come from one of
        /// the two values.
        /// </summary>
        private readonly ITalonConfiguration settings;
        /// <summary>
        /// A client is requested for every PUT or GET and disposed by a using when that call
        /// finishes.
        /// </summary>
        private readonly HttpClientFactory httpClientFactory;
        /// <summary>
        /// Supplies the exponential retry policy that wraps each send; the lambda it runs builds a
        /// new HttpRequestMessage on every attempt, because HttpClient refuses to send the same
        /// request message twice.
        /// </summary>
        private readonly IHttpRetryStrategyFactory retryFactory;
        /// <summary>
        /// Turns a relative path into signature settings and a signature string, which become the
        /// "sig" and "se" query parameters.
        /// </summary>
        private readonly IAuthenticationSignatureProvider authenticationSignatureProvider;
        private ILogger<NasSdkHttpClient> logger;

        /// <summary>
        /// Stores the four dependencies after the Guard checks and creates a typed logger from
        /// loggerFactory.
        /// </summary>
        public NasSdkHttpClient(
            ITalonConfiguration settings,
            HttpClientFactory httpClientFactory,
            IHttpRetryStrategyFactory retryFactory,
            IAuthenticationSignatureProvider authenticationSignatureProvider,
            ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(settings), settings);
            Guard.ArgumentNotNull(nameof(httpClientFactory), httpClientFactory);
            Guard.ArgumentNotNull(nameof(retryFactory), retryFactory);
            Guard.ArgumentNotNull(nameof(authenticationSignatureProvider), authenticationSignatureProvider);

            this.settings = settings;
            this.httpClientFactory = httpClientFactory;
            this.retryFactory = retryFactory;
            this.authenticationSignatureProvider = authenticationSignatureProvider;
            this.logger = loggerFactory.CreateLogger<NasSdkHttpClient>();
        }

        /// <summary>
        /// Registration is the one PUT sent without "sig" and "se": the URL is ApiUrl followed by
        /// the isolation endpoint, with no query string and without BuildRequestUri. A failure
        /// status surfaces as IsolationRequestException thrown by PutIsolationAsync.
        /// </summary>
        public async Task<IsolationIdInfo> RegisterAsync(IsolationRequestModel model)
        {
            logger.LogInformation("Registering for isolation id");

            Guard.ArgumentIsValid(nameof(model), model);

            StringBuilder url = new StringBuilder();
            url.Append(settings.SdkSettings.ApiUrl).Append(EndPoints.IsolationEndpoint);

            var isolationInfo = await PutIsolationAsync(model, new Uri(url.ToString())).ConfigureAwait(continueOnCapturedContext: false);

            logger.LogInformation($"Successfully registered for isolation id: {isolationInfo.IsolationId} for region: {isolationInfo.Region}");

            return isolationInfo;
        }

        /// <summary>
        /// The path is the isolation endpoint plus "/" and the id in Guid's default hyphenated
        /// form. The URL is built from signatureSettings.RelativePath as returned by the provider
        /// rather than the local relativePath, so the signed path and the sent path are the same
        /// value.
        /// </summary>
        public async Task<IsolationIdInfo> UpdateRegistrationAsync(Guid isolationId, IsolationUpdateRequestModel model)
        {
            logger.LogInformation("Updating registration for client id: " + model.ClientId + " with isolation id: " + isolationId);

            Guard.ArgumentIsValid(nameof(model), model);

            string relativePath = EndPoints.IsolationEndpoint + "/" + isolationId;
            AuthenticationSignatureSettings signatureSettings = authenticationSignatureProvider.ConfigureAuthSignatureSettings(relativePath);

            // Starts empty, so "sig" and "se" are the only query parameters on the signed calls.
            Dictionary<string, string> queryParams = new Dictionary<string, string>();
            AddAuthSignatureQueryParams(queryParams, signatureSettings);

            Uri requestUri = BuildRequestUri(signatureSettings.RelativePath, queryParams);

            var isolationInfo = await PutIsolationAsync(model, requestUri).ConfigureAwait(continueOnCapturedContext: false);

            logger.LogInformation("Successfully updated registration for client id: " + model.ClientId + " with isolationId: " + isolationInfo.IsolationId);

            return isolationInfo;
        }

        public async Task<SasTokenResponse> GetSasTokenAsync(Guid isolationId)
        {
            logger.LogInformation($"Getting SAS token for isolation id: {isolationId}");

            Guard.ArgumentNotEmptyGuid(nameof(isolationId), isolationId);

            // The SAS endpoint is a format string; "D" gives 32 hex digits in 8-4-4-4-12 groups
            // with hyphens and no braces.
            string relativePath = string.Format(EndPoints.SasTokenEndpoint, isolationId.ToString("D"));
            AuthenticationSignatureSettings signatureSettings = authenticationSignatureProvider.ConfigureAuthSignatureSettings(relativePath);

            Dictionary<string, string> queryParams = new Dictionary<string, string>();
            AddAuthSignatureQueryParams(queryParams, signatureSettings);

            Uri requestUri = BuildRequestUri(signatureSettings.RelativePath, queryParams);

            var sasToken = await GetAsync<SasTokenResponse>(requestUri).ConfigureAwait(continueOnCapturedContext: false);

            logger.LogInformation($"Successfully got SAS token for isolation id: {isolationId}");

            return sasToken;
        }

        public async Task<AccessTokenResponseModel> GetNebulaAccessTokenAsync(Guid isolationId)
        {
            logger.LogInformation("Getting nebula access token for isolation id: " + isolationId);

            Guard.ArgumentNotEmptyGuid(nameof(isolationId), isolationId);

            // Passing the Guid itself to string.Format uses its default ToString, which yields the
            // same "D" form as the SAS path.
            string relativePath = string.Format(EndPoints.IsolationNebulaAccessTokenEndpoint, isolationId);
            AuthenticationSignatureSettings signatureSettings = authenticationSignatureProvider.ConfigureAuthSignatureSettings(relativePath);

            Dictionary<string, string> queryParams = new Dictionary<string, string>();
            AddAuthSignatureQueryParams(queryParams, signatureSettings);

            Uri requestUri = BuildRequestUri(signatureSettings.RelativePath, queryParams);

            var nebulaAccessToken = await GetAsync<AccessTokenResponseModel>(requestUri).ConfigureAwait(continueOnCapturedContext: false);

            logger.LogInformation("Successfully got nebula access token for isolation id: " + isolationId);

            return nebulaAccessToken;
        }

        /// <summary>
        /// Sends an unsigned GET carrying requestId and expects the API to echo it back. The Guard
        /// check runs before the try, so an empty requestId is not turned into false; any exception
        /// inside the try, including the NasSdkHttpClientException that GetAsync throws on a
        /// failure status, is logged and returns false.
        /// </summary>
        public async Task<bool> CheckNasApiConnectivity(Guid requestId, Guid? isolationId = null, string clientId = null)
        {
            logger.LogInformation("Checking NAS API connectivity");

            Guard.ArgumentNotEmptyGuid(nameof(requestId), requestId);

            try
            {
                string relativePath = EndPoints.NasApiUri;

                var queryParams = new Dictionary<string, string>()
                {
                    { "requestId", requestId.ToString() }
                };

                // Adds isolationId only when it has a value other than Guid.Empty; the nullable's
                // ToString then gives the Guid's hyphenated string.
                if (isolationId != null && isolationId != Guid.Empty)
                {
                    queryParams.Add("isolationId", isolationId.ToString());
                }

                // Adds clientId only when it is not null, empty or whitespace.
                if (!string.IsNullOrWhiteSpace(clientId))
                {
                    queryParams.Add("clientId", clientId);
                }

                var relativeUri = BuildRequestUri(relativePath, queryParams);

                logger.LogInformation($"Checking NAS API connectivity for URL: {relativeUri}");

                NasApiPingResponse response = await GetAsync<NasApiPingResponse>(relativeUri).ConfigureAwait(continueOnCapturedContext: false);

                // A missing body, which ReadObjectResponseAsync returns as null, or an empty
                // echoed id counts as not connected.
                if (response == null || response.RequestId == Guid.Empty)
                {
                    logger.LogInformation($"Finished checking NAS API connectivity. Connected: false");
                    return false;
                }

                // Sending id A and receiving A back gives true; any other non-empty id gives
                // false.
                var isConnected = requestId.Equals(response.RequestId);

                logger.LogInformation($"Finished checking NAS API connectivity. Connected: {isConnected}");

                return isConnected;
            }
            catch (Exception exception)
            {
                this.logger.LogError(exception, "Error verifying NAS API connectivity.");
                return false;
            }
        }

        /// <summary>
        /// Deserializes straight from the response stream through a JsonTextReader with a default
        /// JsonSerializer, so the body is never copied into a string. A null Content yields
        /// default(T). Only JsonException becomes an ApiException carrying the numeric status, an
        /// empty response text and the merged headers; other exceptions, such as stream errors,
        /// pass through unchanged.
        /// </summary>
        public virtual async Task<T> ReadObjectResponseAsync<T>(HttpResponseMessage response, IReadOnlyDictionary<string, IEnumerable<string>> headers)
        {
            logger.LogInformation("Reading and deserializing HTTP response");

            Guard.ArgumentNotNull(nameof(response), response);
            Guard.ArgumentNotNull(nameof(headers), headers);

            if (response?.Content == null)
            {
                return default(T);
            }

            try
            {
                using (var responseStream = await response.Content.ReadAsStreamAsync().ConfigureAwait(continueOnCapturedContext: false))
                using (var streamReader = new StreamReader(responseStream))
                using (var jsonTextReader = new JsonTextReader(streamReader))
                {
                    return JsonSerializer.Create().Deserialize<T>(jsonTextReader);
                }
            }
            catch (JsonException exception)
            {
                var message = $"Could not deserialize the response body stream as {typeof(T).FullName}.";
                this.logger.LogError(exception, message);
                throw new ApiException(message, (int)response.StatusCode, string.Empty, headers, exception);
            }
        }

        /// <summary>
        /// "sig" is the signature computed from the settings and "se" is their ExpiryTimeInTicks.
        /// Dictionary.Add throws if either key already exists, so this is called once, on a fresh
        /// dictionary.
        /// </summary>
        private void AddAuthSignatureQueryParams(Dictionary<string, string> queryParams, AuthenticationSignatureSettings signatureSettings)
        {
            logger.LogDebug("Adding auth signature query params");

            string authSignature = authenticationSignatureProvider.GetAuthenticationSignature(signatureSettings);
            queryParams.Add("sig", authSignature);
            queryParams.Add("se", signatureSettings.ExpiryTimeInTicks);
        }

        /// <summary>
        /// Appends "?" only when there are parameters, then key=value pairs joined by "&amp;".
        /// Values are escaped with Uri.EscapeDataString and keys are not. For example, {sig: "a+b",
        /// se: "123"} on path "/x" gives ApiUrl + "/x?sig=a%2Bb&amp;se=123". new Uri throws if the
        /// combined string is not a valid absolute URI.
        /// </summary>
        private Uri BuildRequestUri(string relativePath, Dictionary<string, string> queryParams)
        {
            StringBuilder url = new StringBuilder();
            url.Append(settings.SdkSettings.ApiUrl).Append(relativePath);

            if (queryParams.Any())
            {
                url.Append("?");

                for (int i = 0; i < queryParams.Count; i++)
                {
                    // ElementAt walks the dictionary in its enumeration order, so parameters
                    // appear in that order; the index check puts "&" between pairs but not after
                    // the last one.
                    var queryParam = queryParams.ElementAt(i);

                    url.Append(queryParam.Key).Append("=").Append(Uri.EscapeDataString(queryParam.Value));

                    if (i < queryParams.Count - 1)
                    {
                        url.Append("&");
                    }
                }
            }

            return new Uri(url.ToString());
        }

        /// <summary>
        /// Serializes the model to JSON on each attempt and PUTs it with a JSON Accept header.
        /// ResponseHeadersRead makes SendAsync return once headers arrive, so the body is read
        /// later by ReadObjectResponseAsync while the response is still inside its using block. The
        /// response is disposed only after that read.
        /// </summary>
        private async Task<IsolationIdInfo> PutIsolationAsync<T>(T model, Uri url)
        {
            logger.LogDebug("PUT request to register for isolation id or update isolation id");

            using (var client = httpClientFactory.GetHttpClient())
            {
                using (var response = await retryFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Exponential).ExecuteAsync(async () =>
                {
                    logger.LogDebug("Trying to send PUT request");

                    // The content and request are disposed when the lambda returns; only the
                    // response leaves the lambda.
                    using (var content = new StringContent(JsonConvert.SerializeObject(model), Encoding.UTF8, "application/json"))
                    using (var request = new HttpRequestMessage())
                    {
                        request.Headers.Accept.Add(MediaTypeWithQualityHeaderValue.Parse("application/json"));
                        request.Content = content;
                        request.Method = HttpMethod.Put;
                        request.RequestUri = url;

                        logger.LogDebug("Sending PUT request");

                        var putResponse = await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None).ConfigureAwait(continueOnCapturedContext: false);
                        logger.LogInformation("Successfully sent PUT request to register for isolation id or update isolation id");

                        return putResponse;
                    }
                }).ConfigureAwait(continueOnCapturedContext: false))
                {
                    // Response headers and content headers are merged into one dictionary; a
                    // content header with the same key overwrites the response header through the
                    // indexer. The merged set is only used if deserialization fails and an
                    // ApiException is built.
                    var headers = response.Headers.ToDictionary(header => header.Key, h => h.Value);
                    if (response.Content != null && response.Content.Headers != null)
                    {
                        foreach (var item in response.Content.Headers)
                        {
                            headers[item.Key] = item.Value;
                        }
                    }

                    // Checked after the retry policy has finished, so whether failing statuses
                    // were retried depends on the policy. The exception carries the reason phrase
                    // and the numeric status code.
                    if (!response.IsSuccessStatusCode)
                    {
                        logger.LogError("PUT request failed when registering for isolation id or updating isolation id: " + response.ReasonPhrase);
                        throw new IsolationRequestException(response.ReasonPhrase)
                        {
                            StatusCode = (int)response.StatusCode
                        };
                    }

                    return await ReadObjectResponseAsync<IsolationIdInfo>(response, headers).ConfigureAwait(continueOnCapturedContext: false);
                }
            }
        }

        /// <summary>
        /// Follows the same path as PutIsolationAsync but sends a GET with no body, and a failure
        /// status throws NasSdkHttpClientException instead of IsolationRequestException.
        /// </summary>
        private async Task<T> GetAsync<T>(Uri url)
        {
            logger.LogDebug("GET request to get SAS token or Nebula token");

            using (var client = httpClientFactory.GetHttpClient())
            {
                var response = await retryFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Exponential).ExecuteAsync(async () =>
                {
                    logger.LogDebug("Trying to send GET request");

                    using (var request = new HttpRequestMessage())
                    {
                        request.Headers.Accept.Add(MediaTypeWithQualityHeaderValue.Parse("application/json"));
                        request.RequestUri = url;
                        request.Method = HttpMethod.Get;

                        logger.LogDebug("Sending GET request");

                        var getResponse = await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None).ConfigureAwait(continueOnCapturedContext: false);
                        logger.LogInformation("Successfully sent GET request to get SAS token or Nebula token");

                        return getResponse;
                    }
                }).ConfigureAwait(continueOnCapturedContext: false);

                // Builds the same merged header dictionary as the PUT path, with content headers
                // overriding response headers of the same name.
                var headers = response.Headers.ToDictionary(header => header.Key, header => header.Value);
                if (response.Content != null && response.Content.Headers != null)
                {
                    foreach (var item in response.Content.Headers)
                    {
                        headers[item.Key] = item.Value;
                    }
                }

                if (!response.IsSuccessStatusCode)
                {
                    logger.LogError("GET request failed when getting SAS token or Nebula token: " + response.ReasonPhrase);
                    throw new NasSdkHttpClientException(response.ReasonPhrase)
                    {
                        StatusCode = (int)response.StatusCode
                    };
                }

                // Reads the body before the enclosing using disposes the client.
                return await ReadObjectResponseAsync<T>(response, headers).ConfigureAwait(continueOnCapturedContext: false);
            }
        }
    }
}
