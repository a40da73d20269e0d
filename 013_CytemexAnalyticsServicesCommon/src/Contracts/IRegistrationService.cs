/*
 * Declares three operations. Registering an isolation id takes product type, license bytes, client
 * id, public key and region. Updating one takes a known isolation id and the same details except
 * region. Requesting an access token takes no arguments.
 */
using System;
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IRegistrationService
    {
        Task<TalonInfo> RegisterIsolationId(string productType, byte[] license, string clientId, string publicKey, string region);

        Task<TalonInfo> UpdateIsolationId(Guid isolationId, string productType, byte[] license, string clientId, string publicKey);

        Task<NebulaAccessToken> RequestAccessToken();
    }
}
