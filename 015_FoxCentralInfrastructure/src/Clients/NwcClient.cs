/*
 * Posts job instance results to a caller-supplied callback URI. Completed results send the output
 * variables mapped to a JSON object, and failed results send the serialized failure message with
 * status=Failed added to the query string. Both paths share one private sender that builds a UTF-8
 * JSON POST and attaches the correlation id header when one is given. They then map the HTTP
 * response to an NwcCallbackEvent and stamp it with the current FoxEvent.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Web;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Infrastructure.Clients;

public class NwcClient : INwcClient
{
    private readonly HttpClient httpClient;

    private readonly IMapper<IEnumerable<CVariable>, JObject> cVariableToJObjectMapper;
    private readonly IMapper<HttpResponseMessage, NwcCallbackEvent> responseMessageToCallbackMapper;

    public NwcClient(HttpClient httpClient, IMapper<IEnumerable<CVariable>, JObject> cVariableToJObjectMapper,
        IMapper<HttpResponseMessage, NwcCallbackEvent> responseMessageToCallbackMapper)
    {
        this.httpClient = httpClient;
        this.cVariableToJObjectMapper = cVariableToJObjectMapper;
        this.responseMessageToCallbackMapper = responseMessageToCallbackMapper;
    }

    public async Task<NwcCallbackEvent> PostCompletedJobInstanceResult(string callbackUri, string correlationId,
        IEnumerable<CVariable> outputVariables)
    {
        if (callbackUri is null)
        {
            throw new ArgumentNullException(nameof(callbackUri));
        }

        outputVariables = outputVariables ?? throw new ArgumentNullException(nameof(outputVariables));

        // new Uri throws for a relative or malformed string, before anything is sent.
        var uri = new Uri(callbackUri);

        var jsonContent = cVariableToJObjectMapper.Map(outputVariables)?.ToString();
        var response = await this.PostNwcJobInstanceCallback(uri, correlationId, jsonContent);
        var callbackEvent = this.responseMessageToCallbackMapper.Map(response);
        callbackEvent.FoxEvent = FoxEvent.Now();

        return callbackEvent;
    }

    public async Task<NwcCallbackEvent> PostFailedJobInstanceResult(string callbackUri, string correlationId,
        NwcFailureMessage jobInstanceError)
    {
        if (callbackUri is null)
        {
            throw new ArgumentNullException(nameof(callbackUri));
        }

        if (jobInstanceError is null)
        {
            throw new ArgumentNullException(nameof(jobInstanceError));
        }

        UriBuilder uri = new(callbackUri);
        // ParseQueryString keeps existing parameters, so for example ?id=7 becomes
        // ?id=7&status=Failed, and an existing status value is replaced.
        var query = HttpUtility.ParseQueryString(uri.Query);

        query["status"] = "Failed";
        uri.Query = query.ToString();

        var response = await this.PostNwcJobInstanceCallback(uri.Uri, correlationId, JsonConvert.SerializeObject(jobInstanceError));
        var callbackEvent = this.responseMessageToCallbackMapper.Map(response);
        callbackEvent.FoxEvent = FoxEvent.Now();

        return callbackEvent;
    }

    private async Task<HttpResponseMessage> PostNwcJobInstanceCallback(Uri uri, string correlationId,
        string jsonContent)
    {
        // The request, and with it its content, is disposed after sending, while the response is
        // returned undisposed for the mapper to read.
        using var request = new HttpRequestMessage(HttpMethod.Post, uri);
        request.Content = new StringContent(jsonContent, Encoding.UTF8, "application/json");

        // A null or empty correlation id omits the header instead of sending it blank.
        if (!string.IsNullOrEmpty(correlationId))
        {
            request.Headers.Add(Constants.NWCConstants.NwcCorrelationId, correlationId);
        }

        return await httpClient.SendAsync(request);
    }
}
