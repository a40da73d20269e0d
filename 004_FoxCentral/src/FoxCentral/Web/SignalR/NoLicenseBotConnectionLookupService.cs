/*
 * Implements the bot connection lookup contract as a no-op: each send method finishes at once
 * without reaching any bot, connection registration and removal keep no state, and each query
 * returns a fixed value. Callers awaiting the Task-returning methods get an already completed
 * task, so they continue immediately and any payload they pass is ignored.
 */
using FoxCentral.Domain;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading.Tasks;
using FoxCentral.Integration.Models;
using NorroVex;

namespace FoxCentral.Web.SignalR
{
    public class NoLicenseBotConnectionLookupService : IBotConnectionLookupService
    {
        private readonly ConcurrentDictionary<string, BotKeyInfo> currentBotConnections = new ConcurrentDictionary<string, BotKeyInfo>();
        private readonly IServiceProvider services;
        private ILogger<NoLicenseBotConnectionLookupService> logger;

        public NoLicenseBotConnectionLookupService(IServiceProvider services, ILoggerFactory loggerFactory)
        {
            this.services = services;
            logger = loggerFactory.CreateLogger<NoLicenseBotConnectionLookupService>();
        }

        /// <summary>
        /// The bot and connection id are discarded, so nothing added here is visible to later
        /// lookups.
        /// </summary>
        public void AddConnection(Bot bot, string connectionId)
        {

        }

        /// <summary>
        /// Returns true for every connection id, even one never added, because no connections are
        /// tracked.
        /// </summary>
        public bool RemoveConnection(string connectionId)
        {
            return true;
        }

        /// <summary>
        /// Always false, so every user and machine pair is reported as not connected.
        /// </summary>
        public bool BotConnected(string userName, string machineName)
        {
            return false;
        }

        /// <summary>
        /// Returns null rather than an empty sequence, so code that enumerates the result must
        /// check for null first.
        /// </summary>
        public IEnumerable<int> GetConnectedBotIds()
        {
            return null;
        }

        /// <summary>
        /// Returns 0 for any connection id, known or not.
        /// </summary>
        public int GetBotIdByConnectionId(string connectionId)
        {
            return 0;
        }

        public Task SendStartWorkItemEventAsync(string userName, string machineName, int workItemId, string projectFileJson, CRecord[] cRecord, string statusTag)
        {
            return Task.CompletedTask;
        }

        public Task SendStartWorkItemIdsEventAsync(string userName, string machineName, int workItemId, int JobInstanceId, int JobBotflowId, CRecord[] cRecord, string statusTag)
        {
            return Task.CompletedTask;
        }

        public Task SendStartJobInstancePreTaskEventAsync(string userName, string machineName, int jobId, string projectFileJson, int jobInstanceId, int botId, int botflowId, string statusTag, List<CVar> cVars)
        {
            return Task.CompletedTask;
        }

        public Task SendStartJobInstancePreTaskIdsEventAsync(string userName, string machineName, int jobId, int jobInstanceId, int botId, int botflowId, string statusTag)
        {
            return Task.CompletedTask;
        }

        public Task SendStartJobInstancePostTaskEventAsync(string userName, string machineName, int jobId, string projectFileJson, int jobInstanceId, int botflowId, string statusTag)
        {
            return Task.CompletedTask;
        }

        public Task SendStartJobInstancePostTaskIdsEventAsync(string userName, string machineName, int jobId, int jobInstanceId, int botflowId, string statusTag)
        {
            return Task.CompletedTask;
        }

        /// <summary>
        /// The restart notice is not sent, so no bot is told about the new origin.
        /// </summary>
        public Task BroadcastRestartInitiatedEvent(string newRpaCentralOrigin)
        {
            return Task.CompletedTask;
        }

        /// <summary>
        /// Pause, like continue, cancel and reset below, returns without doing anything and reports
        /// nothing back.
        /// </summary>
        public void SendPauseEvent(string userName, string machineName)
        {

        }

        /// <summary>
        /// The status request is dropped, and the returned task completes with no response from a
        /// bot.
        /// </summary>
        public Task SendStatusUpdateRequest(string userName, string machineName, StatusUpdateRequest updateRequest)
        {
            return Task.CompletedTask;
        }

        public void SendContinueEvent(string userName, string machineName)
        {

        }

        public void SendCancelEvent(string userName, string machineName)
        {

        }

        public void SendResetBotEvent(string userName, string machineName)
        {

        }

        private Task SendPrePostTaskEventAsync(string eventName, string userName, string machineName, int jobId, int jobInstanceId, int botflowId, string projectFileJson, CRecord[] cRecord, string statusTag, List<CVar> cVars = null)
        {
            return Task.CompletedTask;
        }
    }
}
