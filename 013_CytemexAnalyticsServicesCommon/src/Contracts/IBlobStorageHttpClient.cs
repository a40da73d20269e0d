/*
 * Declares an asynchronous blob storage reachability check returning true or false.
 */
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IBlobStorageHttpClient
    {
        Task<bool> CheckBlobStorageConnectivity();
    }
}
