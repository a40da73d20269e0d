/*
 * Declares the API client calls: fetching a SAS token, registering or updating an isolation,
 * fetching an access token and pinging for connectivity. Every call except registration and the
 * ping takes an isolation Guid. The ping needs only a request id; isolation id and client id are
 * optional.
 */
using System;
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Common.DTOs.ApiClient;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface INasSdkHttpClient
    {
        Task<SasTokenResponse> GetSasTokenAsync(Guid isolationId);

        Task<IsolationIdInfo> RegisterAsync(IsolationRequestModel model);

        Task<IsolationIdInfo> UpdateRegistrationAsync(Guid isolationId, IsolationUpdateRequestModel model);

        Task<AccessTokenResponseModel> GetNebulaAccessTokenAsync(Guid isolationId);

        Task<bool> CheckNasApiConnectivity(Guid requestId, Guid? isolationId = null, string clientId = null);
    }
}
