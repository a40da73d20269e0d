/*
 * Declares an asynchronous event hub notification to a URL, authorised with a SasTokenResponse.
 */
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Common.DTOs.ApiClient;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IEventHubClient
    {
        Task NotifyEventHubWithRetry(string url, SasTokenResponse sasToken);
    }
}
