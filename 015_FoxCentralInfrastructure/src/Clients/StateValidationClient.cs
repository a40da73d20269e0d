/*
 * Posts a FoxCentralState snapshot to the licensing API's state validation endpoint with the API
 * key as a bearer token, but only while the StateManagement feature flag is on. The request goes
 * through a retry policy from the factory that retries once. A non-success final response is
 * logged as a warning rather than thrown.
 */
using System.Net;
using System.Text;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Infrastructure.Strategies.Resilience;
using FoxCentral.Infrastructure.Strategies.Resilience.HttpClient;
using Microsoft.Extensions.Logging;
using Microsoft.FeatureManagement;
using Newtonsoft.Json;
using Polly;

namespace FoxCentral.Infrastructure.Clients;

public class StateValidationClient : IStateValidationClient
{
    private readonly LicensingApiSettings settings;
    private readonly IFeatureManager featureManager;
    private readonly HttpClient? httpClient;
    private readonly IHttpRetryStrategyFactory retryStrategyFactory;
    private readonly ILogger<StateValidationClient> logger;

    public StateValidationClient(HttpClient? httpClient, LicensingApiSettings settings, IFeatureManager featureManager, IHttpRetryStrategyFactory retryStrategyFactory, ILoggerFactory loggerFactory)
    {
        loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        this.httpClient = httpClient;
        this.settings = settings;
        this.featureManager = featureManager;
        this.retryStrategyFactory = retryStrategyFactory;
        // The base address is set once here, so a relative StateValidationEndpoint resolves
        // against it on every send.
        httpClient.BaseAddress = new Uri(this.settings.BaseAddress);
        logger = loggerFactory.CreateLogger<StateValidationClient>();
    }

    public async Task SendStateUpdate(string apiKey, FoxCentralState state)
    {
        // When the flag is off, nothing is sent and the method completes normally.
        if (!await featureManager.IsEnabledAsync(Constants.Features.StateManagement))
        {
            return;
        }

        var response = await retryStrategyFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
            .ExecuteAsync(async () =>
            {
                // A fresh request is built inside the retried delegate because an
                // HttpRequestMessage cannot be sent twice.
                using var request = new HttpRequestMessage(HttpMethod.Post, this.settings.StateValidationEndpoint);
                request.Headers.Add(HttpRequestHeader.Authorization.ToString(), $"Bearer {apiKey}");

                var content = JsonConvert.SerializeObject(state);
                request.Content = new StringContent(content, Encoding.UTF8, "application/json");

                return await this.httpClient.SendAsync(request);
            });

        if (!response.IsSuccessStatusCode)
        {
            this.logger.LogWarning(
                $"Unable to send state update to state api: {response.StatusCode}: {response.ReasonPhrase}");
        }
    }
}
