/*
 * Contract for the client that talks to the licensing service. It covers exchanging a product key
 * for an API key, then using an API key to fetch certificates and license details, to activate or
 * deactivate the license, and to report botflow, bot and version changes. Most reporting members
 * return an HttpStatusCode for the caller to inspect.
 */
using System.Net;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotRole;
using FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;
using FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys;
using FoxCentral.Infrastructure.DTOs.LicenseApi.VersionInformation;

namespace FoxCentral.Infrastructure.Clients;

public interface ILicenseServiceClient
{
    /// <summary>
    /// Only this member takes a product key; every other member except GetTargetLink takes an
    /// apiKey, and GetTargetLink takes no key at all.
    /// </summary>
    public Task<string> GetApiKey(string productKey);

    public Task<EncryptionCertificates> GetEncryptionCertificates(string apiKey);

    public Task DeactivateLicense(string apiKey);

    public Task ActivateLicense(string apiKey);

    public Task<ProductKey> GetLicenseInfo(string apiKey);

    public Task<HttpStatusCode> SendBotflowRunEvents(string apiKey, BotflowRunData botflowEventsDto);

    public Task<HttpStatusCode> SendBotflowDeletedFlag(string apiKey, BotflowDeletedData deletedData);

    public Task<string> GetTargetLink();

    public Task<HttpStatusCode> SendBotflowUpdateName(string apiKey, IEnumerable<BotflowUpdateNameData> updateNameDtos);

    public Task<HttpStatusCode> SendUpdateBotflowsDeleted(string apiKey,
        IEnumerable<BotflowUpdateDeletedData> updateDeleteDtos);

    public Task<HttpStatusCode> SendUpdateVersionInformation(string apiKey, ProductVersionUpdate productVersionUpdate);
    
    public Task<HttpStatusCode> SendBotflowsPublishedFlag(string apiKey,
        IEnumerable<BotflowPublishedData> botflowsPublishedData);
    
    /// <summary>
    /// Bot members identify a bot by an integer id, and UpdateBotRole passes the role as an int.
    /// </summary>
    public Task<HttpStatusCode> SyncBots(string apiKey, IEnumerable<BotRoleData> bots);
    public Task<HttpStatusCode> SyncBotflows(string apiKey, IEnumerable<BotflowSyncData> botflows);
    public Task<HttpStatusCode> AddBot(string apiKey, BotRoleData bot);
    public Task<HttpStatusCode> AddBots(string apiKey, IEnumerable<BotRoleData> bots);
    public Task<HttpStatusCode> RemoveBot(string apiKey, int botId);
    public Task<HttpStatusCode> UpdateBotRole(string apiKey, int botId, int botRole);
    public Task<HttpStatusCode> UpdateBotName(string apiKey, int botId, string name); 
}
