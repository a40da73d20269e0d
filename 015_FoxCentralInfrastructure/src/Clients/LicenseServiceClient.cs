/*
 * Wraps the licensing HTTP API behind ILicenseServiceClient. Each public method builds a request
 * inside a retry policy from the injected factory and sends it through one shared HttpClient,
 * whose base address the constructor sets once. The method then reads the final response.
 * GetApiKey exchanges a product key for an api key, and most other calls send that key as a bearer
 * token; GetApiKey and GetTargetLink send no token. Lookup and activation calls throw typed
 * licensing exceptions or return null on bad responses, while the bot and botflow senders use a
 * single-retry policy, log failures and return the status code for the caller to judge.
 */
using FoxCentral.Infrastructure.DTOs.LicenseApi.Authentication;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotRole;
using FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;
using FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys;
using FoxCentral.Infrastructure.DTOs.LicenseApi.RPAVersionMaps;
using FoxCentral.Infrastructure.DTOs.LicenseApi.VersionInformation;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Infrastructure.Strategies.Resilience;
using FoxCentral.Infrastructure.Strategies.Resilience.HttpClient;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System.Diagnostics.CodeAnalysis;
using System.DirectoryServices.ActiveDirectory;
using System.Net;
using System.Runtime.Versioning;
using System.Text;
using Domain = System.DirectoryServices.ActiveDirectory.Domain;

namespace FoxCentral.Infrastructure.Clients;

[ExcludeFromCodeCoverage]
public class LicenseServiceClient : ILicenseServiceClient
{
	/// <summary>
	/// Supplies the base address and the endpoint strings, which HttpClient resolves relative to
	/// that base address.
	/// </summary>
	readonly LicensingApiSettings settings;
	/// <summary>
	/// Its BuildVersion goes into the api key request body and into the version-map URL.
	/// </summary>
	readonly BuildSettings buildSettings;
	/// <summary>
	/// Shared by every call; the constructor changes its BaseAddress, and HttpClient rejects that
	/// change once it has sent a request, so the injected client must be unused.
	/// </summary>
	readonly HttpClient client;
	readonly ILogger<LicenseServiceClient> logger;
	/// <summary>
	/// Supplies either the Default policy or the RetryOnce policy; lookups and activation use
	/// Default, and the bot and botflow senders use RetryOnce.
	/// </summary>
	readonly IHttpRetryStrategyFactory retryStrategyFactory;

	/// <summary>
	/// One message shared by both Active Directory catch blocks in ActivateLicense, so callers see
	/// the same text for either failure.
	/// </summary>
	private const string ADConnectivityMessage = "Unable to determine the server's domain. Please check network connectivity to the domain.";

	public LicenseServiceClient(
		HttpClient httpClient,
		LicensingApiSettings settings,
		BuildSettings buildSettings,
		ILoggerFactory loggerFactory,
		IHttpRetryStrategyFactory retryStrategyFactory)
	{
		client = httpClient;
		// new Uri throws if BaseAddress is null or not an absolute URI, so a misconfigured setting
		// fails at construction rather than on the first call.
		client.BaseAddress = new Uri(settings.BaseAddress);
		logger = loggerFactory.CreateLogger<LicenseServiceClient>();
		this.settings = settings;
		this.buildSettings = buildSettings;
		this.retryStrategyFactory = retryStrategyFactory;
	}

	/// <summary>
	/// Sends no bearer header because this call is what produces the api key the other methods
	/// need.
	/// </summary>
	public async Task<string?> GetApiKey(string productKey)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.Default)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to get api key");
				// The request is created inside the lambda because an HttpRequestMessage cannot be
				// sent twice, so each retry attempt needs a fresh one; a null endpoint becomes "",
				// which targets the base address itself.
				var request = new HttpRequestMessage(HttpMethod.Post, settings.AuthenticationEndpoint ?? "");

				var apiKeyRequest = new ApiKeyRequest
				{
					ProductKey = productKey,
					RPACVersionNumber = buildSettings.BuildVersion
				};
				request.Content = new StringContent(JsonConvert.SerializeObject(apiKeyRequest), Encoding.UTF8, "application/json");
				return await client.SendAsync(request);
			});

		// Only 401 and 403 throw here; any other status, success or not, goes on to the
		// content-type check.
		if (response.StatusCode == HttpStatusCode.Forbidden
			|| response.StatusCode == HttpStatusCode.Unauthorized)
		{
			throw new LicensingApiException("Could not authenticate with Licensing API server");
		}
		else if (response.Content.Headers.ContentType!.MediaType != "application/json")
		{
			logger.LogWarning("Response from licensing server is not in expected format");
			return null;
		}
		else
		{
			// Only the ApiKey property of the response body is returned; the rest of
			// AuthenticationInfo is dropped.
			return JsonConvert.DeserializeObject<AuthenticationInfo>(await response.Content.ReadAsStringAsync())!.ApiKey;
		}
	}

	/// <summary>
	/// Unlike the other methods, this one requires exactly 200 OK and converts transport failures
	/// into a connectivity exception.
	/// </summary>
	public async Task<EncryptionCertificates> GetEncryptionCertificates(string apiKey)
	{
		try
		{
			var response = await retryStrategyFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Default).ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to get encryption certificate");
				// Disposing the request after SendAsync returns leaves the returned response
				// readable, because the response is a separate object.
				using (var request = new HttpRequestMessage(HttpMethod.Get, settings.EncryptionCertificateEndpoint))
				{
					request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
					return await client.SendAsync(request);
				}
			});

			if (response.StatusCode != HttpStatusCode.OK)
			{
				// The status code travels on the exception, so callers can tell a 404 from a 500
				// without parsing text.
				throw new LicensingApiHttpException { StatusCode = response.StatusCode };
			}
			else if (response.Content.Headers.ContentType!.MediaType != "application/json")
			{
				throw new LicensingApiException("Unexpected content type returned from licensing server");
			}
			else
			{
				var deserializedCertificates = JsonConvert.DeserializeObject<EncryptionCertificates>(await response.Content.ReadAsStringAsync());

				// A body of the JSON literal null deserializes to null, which is rejected here
				// instead of being returned.
				if (deserializedCertificates == null)
				{
					throw new LicensingApiException("Valid encryption certificates were not returned by the licensing server");
				}

				return deserializedCertificates;
			}
		}
		catch (HttpRequestException)
		{
			// Only HttpRequestExceptions that escape the retry policy reach here; they are
			// reported with the configured base address.
			throw new LicensingApiConnectivityException(settings.BaseAddress);
		}
	}

	/// <summary>
	/// Uses DELETE on the same endpoint that ActivateLicense POSTs to; any non-2xx status throws
	/// and the body is never read.
	/// </summary>
	public async Task DeactivateLicense(string apiKey)
	{
		var response = await retryStrategyFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Default).ExecuteAsync(async () =>
		{
			logger.LogDebug("Trying to deactivate license");
			using (var request = new HttpRequestMessage(HttpMethod.Delete, settings.LicenseActivationEndpoint))
			{
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request);
			}
		});

		if (!response.IsSuccessStatusCode)
		{
			throw new LicenseDeactivationException();
		}
	}

	/// <summary>
	/// Restricted to Windows because resolving the computer's Active Directory domain relies on
	/// System.DirectoryServices.
	/// </summary>
	[SupportedOSPlatform("windows")]
	public async Task ActivateLicense(string apiKey)
	{
		// Initialised only to satisfy definite assignment; every path below either assigns the
		// domain name or throws.
		string currentDomain = string.Empty;
		try
		{
			// The domain is resolved once, before the retry loop, so retries repeat only the HTTP
			// call and never the directory lookup.
			currentDomain = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain().Name;
		}
		catch (ActiveDirectoryServerDownException ex)
		{
			throw new ComputerDomainResolutionException(ADConnectivityMessage, ex);
		}
		catch (ActiveDirectoryObjectNotFoundException ex)
		{
			throw new ComputerDomainResolutionException(ADConnectivityMessage, ex);
		}

		// The domain name and local machine name make up the activation body sent to the server.
		LicenseActivation activationInfo = new LicenseActivation { Domain = currentDomain, MachineName = Environment.MachineName };

		var response = await retryStrategyFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Default).ExecuteAsync(async () =>
		{
			logger.LogDebug("Trying to activate license");
			using (var request = new HttpRequestMessage(HttpMethod.Post, settings.LicenseActivationEndpoint))
			{
				request.Content = new StringContent(JsonConvert.SerializeObject(activationInfo), Encoding.UTF8, "application/json");
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request);
			}
		});

		if (!response.IsSuccessStatusCode)
		{
			// Any non-2xx status ends in this exception, which carries no status code or body.
			throw new LicenseActivationException();
		}
	}

	/// <summary>
	/// A non-success status is logged and returns null rather than throwing, but a success with the
	/// wrong content type still throws.
	/// </summary>
	public async Task<ProductKey?> GetLicenseInfo(string apiKey)
	{
		var response = await retryStrategyFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Default).ExecuteAsync(async () =>
		{
			logger.LogDebug("Trying to get license information");
			using (var request = new HttpRequestMessage(HttpMethod.Get, settings.LicenseEndpoint))
			{
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request);
			}
		});

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Failed to get license information from RPA API. Error code is {response.StatusCode}.");

			return null;
		}
		else if (response.Content.Headers.ContentType!.MediaType != "application/json")
		{
			throw new LicensingApiException("Unexpected content type returned");
		}
		else
		{
			// Can still return null when the body is the JSON literal null.
			return JsonConvert.DeserializeObject<ProductKey>(await response.Content.ReadAsStringAsync());
		}
	}

	/// <summary>
	/// Failures are only logged; the raw status code is returned so the caller decides whether to
	/// resend the run data.
	/// </summary>
	public async Task<HttpStatusCode> SendBotflowRunEvents(string apiKey, BotflowRunData runData)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to send botflow run data");
				using (var request = new HttpRequestMessage(HttpMethod.Post, settings.LicenseBotflowRunsEndpoint))
				{
					request.Content = new StringContent(JsonConvert.SerializeObject(runData), Encoding.UTF8, "application/json");
					request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
					return await client.SendAsync(request);
				}
			});

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Sending botflow run data failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}

	public async Task<HttpStatusCode> SendBotflowDeletedFlag(string apiKey, BotflowDeletedData deletedData)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to send botflow deleted flag");
				using (var request = new HttpRequestMessage(HttpMethod.Post, settings.LicenseBotflowDeletedEndpoint))
				{
					request.Content = new StringContent(JsonConvert.SerializeObject(deletedData), Encoding.UTF8, "application/json");
					request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
					return await client.SendAsync(request);
				}
			});

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Sending botflow deleted flag failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}

	/// <summary>
	/// Sends no bearer token; the URL is the version-map endpoint, "/RPAC/" and the build version,
	/// so "maps" with version "1.2.3" gives "maps/RPAC/1.2.3".
	/// </summary>
	public async Task<string?> GetTargetLink()
	{
		var response = await retryStrategyFactory.GetAsyncRetryPolicy(HttpRetryPolicyType.Default).ExecuteAsync(async () =>
		{
			logger.LogDebug("Trying to get RPAB target link.");
			using (var request = new HttpRequestMessage(HttpMethod.Get, settings.RPAVersionMapEndpoint + "/RPAC/" + buildSettings.BuildVersion))
			{
				return await client.SendAsync(request);
			}
		});

		if (!response.IsSuccessStatusCode)
		{
			// This failure raises the same exception type as ActivateLicense, so catching by type
			// does not show which call failed.
			throw new LicenseActivationException();
		}
		if (response.Content.Headers.ContentType!.MediaType != "application/json")
		{
			throw new LicensingApiException("Unexpected content type returned");
		}

		else
		{
			// Only TargetLink is taken from the RPAVersionMap body; a JSON null body would fail on
			// this dereference.
			return JsonConvert.DeserializeObject<RPAVersionMap>(await response.Content.ReadAsStringAsync())!.TargetLink;
		}
	}

	/// <summary>
	/// The whole collection is serialized as one JSON array and sent in a single request, not one
	/// request per item.
	/// </summary>
	public async Task<HttpStatusCode> SendBotflowUpdateName(string apiKey, IEnumerable<BotflowUpdateNameData> updateNameDtos)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to send botflow update name");
				using (var request = new HttpRequestMessage(HttpMethod.Post, settings.LicenseUpdateBotflowNameEndpoint))
				{
					request.Content = new StringContent(JsonConvert.SerializeObject(updateNameDtos), Encoding.UTF8, "application/json");
					request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
					return await client.SendAsync(request);
				}
			});

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Sending botflow update name failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}
	/// <summary>
	/// Failure is logged and the status returned; a partial failure within the array is not visible
	/// at this level.
	/// </summary>
	public async Task<HttpStatusCode> SendUpdateBotflowsDeleted(string apiKey, IEnumerable<BotflowUpdateDeletedData> updateDeleteDtos)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to send botflow update deleted");
				using (var request = new HttpRequestMessage(HttpMethod.Post, settings.LicenseUpdateBotflowsDeletedEndpoint))
				{
					request.Content = new StringContent(JsonConvert.SerializeObject(updateDeleteDtos), Encoding.UTF8, "application/json");
					request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
					return await client.SendAsync(request);
				}
			});

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Sending botflow update deleted failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}
	/// <summary>
	/// Uses PUT rather than POST for the version update.
	/// </summary>
	public async Task<HttpStatusCode> SendUpdateVersionInformation(string apiKey, ProductVersionUpdate productVersionUpdate)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to send product version update");
				using (var request = new HttpRequestMessage(HttpMethod.Put, settings.LicenseUpdateProductVersionEndpoint))
				{
					request.Content = new StringContent(JsonConvert.SerializeObject(productVersionUpdate), Encoding.UTF8, "application/json");
					request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
					return await client.SendAsync(request);
				}
			});

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Sending update product version failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}
	/// <summary>
	/// Also a PUT; the published flags for all botflows go in one array body.
	/// </summary>
	public async Task<HttpStatusCode> SendBotflowsPublishedFlag(string apiKey, IEnumerable<BotflowPublishedData> botflowsPublishedData)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to send botflow published");
				using (var request = new HttpRequestMessage(HttpMethod.Put, settings.LicenseBotflowPublishedEndpoint))
				{
					request.Content = new StringContent(JsonConvert.SerializeObject(botflowsPublishedData), Encoding.UTF8, "application/json");
					request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
					return await client.SendAsync(request);
				}
			});

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Sending botflow published failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}

	/// <summary>
	/// ConfigureAwait(false) lets the continuation resume on any thread, which suits this method
	/// because nothing after the await depends on a captured context.
	/// </summary>
	public async Task<HttpStatusCode> SyncBots(string apiKey, IEnumerable<BotRoleData> bots)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to sync bots");
				using var request = new HttpRequestMessage(HttpMethod.Post, settings.BotRoleSyncBotsEndpoint);
				request.Content = new StringContent(JsonConvert.SerializeObject(bots), Encoding.UTF8, "application/json");
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request).ConfigureAwait(false);
			})
			.ConfigureAwait(false);

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Sync bots failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}
	public async Task<HttpStatusCode> UpdateBotName(string apiKey, int botId, string name)
	{
		var retryPolicy = retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce);

		// Built once outside the lambda because it does not change between attempts; endpoint
		// "bots/name" with botId 42 gives "bots/name/42".
		var url = $"{settings.BotRoleUpdateBotNameEndpoint}/{botId}";

		var response = await retryPolicy
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to update bot name");
				using var request = new HttpRequestMessage(HttpMethod.Put, url);
				// The name is serialized as a JSON string literal, so the value Robot is sent as
				// the quoted body "Robot".
				request.Content = new StringContent(JsonConvert.SerializeObject(name), Encoding.UTF8, "application/json");
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request).ConfigureAwait(false);
			})
			.ConfigureAwait(false);

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Update bot name failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}
	/// <summary>
	/// Posts one BotRoleData object, while AddBots posts a JSON array of them to a separate
	/// endpoint.
	/// </summary>
	public async Task<HttpStatusCode> AddBot(string apiKey, BotRoleData bot)
	{
		var response = await retryStrategyFactory.
			GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to add bot");
				using var request = new HttpRequestMessage(HttpMethod.Post, settings.BotRoleAddBotEndpoint);
				request.Content = new StringContent(JsonConvert.SerializeObject(bot), Encoding.UTF8, "application/json");
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request).ConfigureAwait(false);
			})
			.ConfigureAwait(false);

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Add bot failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}

	public async Task<HttpStatusCode> AddBots(string apiKey, IEnumerable<BotRoleData> bots)
	{
		var response = await retryStrategyFactory.
			GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to add bots");
				using var request = new HttpRequestMessage(HttpMethod.Post, settings.BotRoleAddBotsEndpoint);
				request.Content = new StringContent(JsonConvert.SerializeObject(bots), Encoding.UTF8, "application/json");
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request).ConfigureAwait(false);
			})
			.ConfigureAwait(false);

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Add bots failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}

	/// <summary>
	/// Uses POST, not DELETE, and sends the id as a bare JSON number body, so botId 7 is sent as 7.
	/// </summary>
	public async Task<HttpStatusCode> RemoveBot(string apiKey, int botId)
	{
		var response = await retryStrategyFactory.
			GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to remove bot");
				using var request = new HttpRequestMessage(HttpMethod.Post, settings.BotRoleRemoveBotEndpoint);
				request.Content = new StringContent(JsonConvert.SerializeObject(botId), Encoding.UTF8, "application/json");
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request).ConfigureAwait(false);
			})
			.ConfigureAwait(false);

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Remove bot failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}

	public async Task<HttpStatusCode> UpdateBotRole(string apiKey, int botId, int botRole)
	{
		var retryPolicy = retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce);

		// Both values go in the path, so botId 42 and role 3 give ".../42/3", and the request
		// carries no body.
		var url = $"{settings.BotRoleUpdateBotRoleEndpoint}/{botId}/{botRole}";

		var response = await retryPolicy
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to update bot role");
				using var request = new HttpRequestMessage(HttpMethod.Put, url);
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request).ConfigureAwait(false);
			})
			.ConfigureAwait(false);

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Update bot role failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}

	/// <summary>
	/// Like the other sync senders, it posts the full set as one array and returns the final status
	/// after at most one retry.
	/// </summary>
	public async Task<HttpStatusCode> SyncBotflows(string apiKey, IEnumerable<BotflowSyncData> botflows)
	{
		var response = await retryStrategyFactory
			.GetAsyncRetryPolicy(HttpRetryPolicyType.RetryOnce)
			.ExecuteAsync(async () =>
			{
				logger.LogDebug("Trying to sync botflows");
				using var request = new HttpRequestMessage(HttpMethod.Post, settings.LicenseBotflowSyncEndpoint);
				request.Content = new StringContent(JsonConvert.SerializeObject(botflows), Encoding.UTF8, "application/json");
				request.Headers.Add(HttpRequestHeader.Authorization.ToString(), "Bearer " + apiKey);
				return await client.SendAsync(request).ConfigureAwait(false);
			})
			.ConfigureAwait(false);

		if (!response.IsSuccessStatusCode)
		{
			logger.LogError($"Sync botflows failed with request status code: {response.StatusCode}");
		}

		return response.StatusCode;
	}
}
