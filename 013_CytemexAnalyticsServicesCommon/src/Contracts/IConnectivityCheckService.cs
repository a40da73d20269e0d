/*
 * Declares one asynchronous connectivity check keyed by a request id. Isolation id and client id
 * are optional and default to null. It yields a CheckConnectivityResults.
 */
using System;
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IConnectivityCheckService
    {
        Task<CheckConnectivityResults> CheckConnectivity(Guid requestId, Guid? isolationId = null, string clientId = null);
    }
}
