/*
 * Builds a snapshot of counts for bots, jobs, data files, projects, schedules and users from the
 * database, the connection lookup and the work tracker, adds caller-supplied delta counts, and
 * sends the result to the validation client when a license API key exists. UpdateState drives the
 * flow, and GetFoxCentralSnapshot composes filtered bot queries and awaits each count in turn on
 * the single injected context. BuildBotCountsWithDelta decides whether delta bots are added, and
 * BuildBotConnectionCounts produces total, distinct-machine and distinct-user counts.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Extensions;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Models;
using FoxCentral.Web.SignalR;
using Microsoft.EntityFrameworkCore;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http.Json;
using System.Threading.Tasks;

namespace FoxCentral.Web.StateManagement
{
    public class StateManagerService : IStateManagerService
    {
        private readonly IBotConnectionLookupService connectionService;
        private readonly RouteAuthorizationConfiguration authSettings;
        private readonly ILicenseAPIKeyProvider apiKeyProvider;
        private readonly IStateValidationClient stateValidationClient;
        private readonly FoxCentralContext dbContext;
        private readonly IWorkTracker workTracker;
        private FoxCentralStateDelta Delta { get; set; }

        public StateManagerService(IStateValidationClient stateValidationClient, FoxCentralContext dbContext, IWorkTracker workTracker, IBotConnectionLookupService connectionService, RouteAuthorizationConfiguration authSettings, ILicenseAPIKeyProvider apiKeyProvider)
        {
            this.stateValidationClient = stateValidationClient;
            this.dbContext = dbContext;
            this.workTracker = workTracker;
            this.connectionService = connectionService;
            this.authSettings = authSettings;
            this.apiKeyProvider = apiKeyProvider;
        }

        public async Task UpdateState(FoxCentralStateDelta delta)
        {
            // The snapshot is built and converted before the key check, so all the queries run
            // even when nothing is sent.
            FoxCentralState foxCentralState = (await GetFoxCentralSnapshot(delta))
                                              .ConvertToFoxCentralState();
            string apiKey = apiKeyProvider.GetAPIKey();

            // A null or empty key skips the send without raising an error.
            if (!string.IsNullOrEmpty(apiKey))
            {
                await stateValidationClient.SendStateUpdate(apiKey, foxCentralState);
            }
        }

        private async Task<FoxCentralStateDto> GetFoxCentralSnapshot(FoxCentralStateDelta delta = null)
        {             
            // A missing delta becomes a fresh instance, so the member reads below do not throw on
            // null.
            if(delta == null)
            {
                delta = new FoxCentralStateDelta();
            }
            
            FoxCentralStateDto state = new FoxCentralStateDto();
            IQueryable<Bot> bots = dbContext.Bots;
            IEnumerable<int> connectedBotIds = connectionService.GetConnectedBotIds();
            // A null result from the lookup becomes an empty set, so the connected,
            // connected-enabled and running groups count zero database bots.
            HashSet<int> connectedBotsHash = connectedBotIds?.ToHashSet() ?? [];
            // These queries are only composed here and run when each CountAsync is awaited, using
            // the captured hash set for the membership test.
            IQueryable<Bot> connectedBots = dbContext.Bots.Where(bot => connectedBotsHash.Contains(bot.Id));
            IQueryable<Bot> enabledBots = dbContext.Bots.Where(bot => bot.Enabled);
            IQueryable<Bot> connectedEnabledBots = enabledBots.Where(bot => connectedBotsHash.Contains(bot.Id));
            // Running bots must pass all three filters: enabled, connected, and listed by the
            // tracker as running.
            IQueryable<Bot> runningBots = connectedEnabledBots.Where(bot => workTracker.GetRunningBotIds().Contains(bot.Id));

            state.Bots = await this.BuildBotCountsWithDelta(bots, delta.AddedTotalBots);
            state.ConnectedBots = await this.BuildBotCountsWithDelta(connectedBots, delta.AddedConnectedBots);
            state.EnabledBots = await this.BuildBotCountsWithDelta(enabledBots, delta.AddedEnabledBots);
            state.EnabledConnectedBots = await this.BuildBotCountsWithDelta(connectedEnabledBots, delta.AddedConnectedEnabledBots);
            state.RunningBots = await this.BuildBotCountsWithDelta(runningBots, delta.AddedRunningBots);
            
            state.SavedJobs = await dbContext.Jobs.CountAsync() + delta.AddedSavedJobs;
            state.DataFiles = await dbContext.JobData.CountAsync() + delta.AddedDataFiles;
            state.Projects = await dbContext.Projects.CountAsync() + delta.AddedProjects;
            state.ActiveJobInstances = workTracker.ActiveJobInstanceCount() + delta.AddedActiveJobInstances;
            state.Schedules = await dbContext.Schedules.CountAsync() + delta.AddedSchedules;
            state.FoxCentralUsers = await dbContext.FoxCentralUsers.CountAsync() + delta.AddedUsers;
            // Admins come from configuration rather than the database and get no delta.
            state.FoxCentralAdmins = authSettings.AdminUsers != null
                ? authSettings.AdminUsers.Count()
                : 0;
            
            return state;
        }

        private async Task<BotConnectionCountsDto> BuildBotCountsWithDelta(IQueryable<Bot> bots, IEnumerable<Bot> botDelta)
        {
            // The exception carries no parameter name.
            if (bots == null)
                throw new ArgumentNullException();

            // A null bot delta yields database counts only.
            return botDelta != null ? await this.BuildBotConnectionCounts(bots, botDelta) : await this.BuildBotConnectionCounts(bots);
        }

        /// <summary>
        /// Distinct machines and users are counted separately for the query and the delta and then
        /// summed, so a value in both is counted twice. For example, database bots on machines A,
        /// A, B with users u1, u2, u2, plus one delta bot on machine B with user u3, give TotalBots
        /// 3+1=4, TotalMachines 2+1=3 and TotalUsers 2+1=3.
        /// </summary>
        private async Task<BotConnectionCountsDto> BuildBotConnectionCounts(IQueryable<Bot> Bots, IEnumerable<Bot> botDelta = null)
        {
            return new BotConnectionCountsDto
            {
                TotalBots = await Bots.CountAsync() + (botDelta != null ? botDelta.Count() : 0),
                TotalMachines = await Bots.Select(bot => bot.MachineName).Distinct().CountAsync() + (botDelta != null ? botDelta.Select(bot => bot.MachineName).Distinct().Count() : 0),
                TotalUsers = await Bots.Select(bot => bot.UserName).Distinct().CountAsync() + (botDelta != null ? botDelta.Select(bot => bot.UserName).Distinct().Count() : 0),
            };
        }
    }
}
