/*
 * Declares an asynchronous event hub reachability check returning true or false.
 */
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IEventHubHttpClient
    {
        Task<bool> CheckEventHubConnectivity();
    }
}
