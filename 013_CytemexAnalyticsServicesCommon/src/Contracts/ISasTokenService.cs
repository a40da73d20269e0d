/*
 * Declares one asynchronous call, taking no arguments, that yields a SasTokenResponse.
 */
using Cytemex.Analytics.Services.Common.DTOs.ApiClient;
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface ISasTokenService
    {
        Task<SasTokenResponse> RequestSasTokenWithRetry();
    }
}
