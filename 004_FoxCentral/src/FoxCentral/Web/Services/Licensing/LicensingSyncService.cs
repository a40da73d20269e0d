/*
 * Pushes the local inventory of bots and botflows to the licensing service. SyncAllAsync checks
 * the API key, resolves the machine's Active Directory domain, and reads all bots and all jobs
 * with their projects. It maps them to BotRoleData and BotflowSyncData payloads, sends bots and
 * then botflows, and throws on the first response that is not 200 OK. The domain lookup yields an
 * empty string instead of throwing.
 */
using System.Runtime.Versioning;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotRole;
using Microsoft.EntityFrameworkCore;
using System.Net;
using System.DirectoryServices.ActiveDirectory;

namespace FoxCentral.Web.Services.Licensing
{
    public class LicensingSyncService
    {
        private readonly FoxCentralContext dbContext;
        private readonly ILicenseServiceClient licenseServiceClient;
        private readonly ILogger<LicensingSyncService> logger;

        public LicensingSyncService(
            FoxCentralContext dbContext,
            ILicenseServiceClient licenseServiceClient,
            ILogger<LicensingSyncService> logger)
        {
            this.dbContext = dbContext;
            this.licenseServiceClient = licenseServiceClient;
            this.logger = logger;
        }

        [SupportedOSPlatform("windows")]
        public async Task SyncAllAsync(string apiKey, CancellationToken token)
        {
            // Null, empty or whitespace keys fail before any database read or network call.
            if (string.IsNullOrWhiteSpace(apiKey))
            {
                throw new ArgumentException("API key is required.", nameof(apiKey));
            }

            var domain = this.ResolveDomainBestEffort();

            // Bots -> BotRoleData
            var bots = await this.dbContext.Bots.ToListAsync();
            // Each bot keeps its own Domain when set, otherwise it takes the resolved machine
            // domain, which is empty if the lookup failed. ProductKeyId is 0 and ModifiedOn null
            // for every bot. CreatedOn converts DateAdded to UTC, so 09:00 +02:00 is sent as
            // 07:00.
            var botsPayload = bots
                .Select(b => new BotRoleData
                {
                    BotId = b.Id,
                    ProductKeyId = 0,
                    MachineName = b.MachineName,
                    Domain = b.Domain ?? domain,
                    Username = b.UserName,
                    BotRole = (int)b.BotRole,
                    CreatedOn = b.DateAdded.UtcDateTime,
                    ModifiedOn = null,
                    Name = b.Name
                })
                .ToList();

            // Include loads each job's Project in the same query, so the Published and
            // BotflowSignature reads below see it.
            var jobs = await this.dbContext.Jobs
                .Include(j => j.Project)
                .ToListAsync();

            var machineName = Environment.MachineName;
            // Jobs with a null, empty or whitespace name are skipped. Every botflow reports this
            // server's machine name and domain, and Published is false when the project is
            // missing. For deleted jobs LastEdited also serves as the deletion date, so a job last
            // edited at 12:00 UTC sends 12:00 for both; live jobs send a null DateDeleted.
            var botflowsPayload = jobs
                .Where(j => !string.IsNullOrWhiteSpace(j.Name))
                .Select(j => new BotflowSyncData
                {
                    BotflowId = j.Id,
                    ProductKeyId = 0,
                    BotflowFileName = j.Name,
                    MachineName = machineName,
                    Domain = domain,
                    Published = j.Project?.IsPublished ?? false,
                    Deleted = j.IsDeleted,
                    DateDeleted = j.IsDeleted ? j.LastEdited.UtcDateTime : (DateTime?)null,
                    DateLastChanged = j.LastEdited.UtcDateTime,
                    BotflowSignature = j.Project?.BotflowSignature,
                })
                .ToList();

            // Bots
            this.logger.LogInformation("Calling Licensing API: SyncBots...");
            // Bots go first; a non-200 status throws here, so botflows are not sent and nothing
            // already sent is undone.
            var botsStatus = await this.licenseServiceClient.SyncBots(apiKey, botsPayload).ConfigureAwait(false);
            if (botsStatus != HttpStatusCode.OK)
            {
                throw new InvalidOperationException($"SyncBots failed with status code {botsStatus}.");
            }

            // Botflows
            this.logger.LogInformation("Calling Licensing API: SyncBotflows...");
            // Any status other than 200 OK, including other 2xx codes, fails the whole sync.
            var botflowsStatus = await this.licenseServiceClient.SyncBotflows(apiKey, botflowsPayload).ConfigureAwait(false);
            if (botflowsStatus != HttpStatusCode.OK)
            {
                throw new InvalidOperationException($"SyncBotflows failed with status code {botflowsStatus}.");
            }
        }

        /// <summary>
        /// Catches every exception, such as the computer not being joined to a domain, and returns
        /// an empty string so the sync can continue.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private string ResolveDomainBestEffort()
        {
            try
            {
                var current = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain();
                return current.Name;
            }
            catch
            {
                return string.Empty;
            }
        }
    }
}
