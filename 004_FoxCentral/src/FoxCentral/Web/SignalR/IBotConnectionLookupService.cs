using NorroVex;
using FoxCentral.Domain;
using FoxCentral.Integration.Models;

namespace FoxCentral.Web.SignalR
{
    /// <summary>
    /// Contract for tracking bot SignalR connections and sending events to bots by user name and
    /// machine name.
    /// </summary>
    public interface IBotConnectionLookupService
    {
        /// <summary>
        /// A bot and a connection id are stored as a pair so later lookups work by either one.
        /// </summary>
        void AddConnection(Bot bot, string connectionId);

        /// <summary>
        /// Removes a connection from the collection.
        /// </summary>
        /// <param name="connectionId">The connection id corresponding to the Bots</param>
        /// <returns>A bool indicating wether an element was removed</returns>
        bool RemoveConnection(string connectionId);

        /// <summary>
        /// Checks whether a bot is connected.
        /// </summary>
        /// <param name="userName">The bot's user name.</param>
        /// <param name="machineName">The bot's machine name.</param>
        /// <returns>A bool indicating wether the bot is connected.</returns>
        bool BotConnected(string userName, string machineName);

        IEnumerable<int> GetConnectedBotIds();

        /// <summary>
        /// Maps a connection id back to the id of its bot.
        /// </summary>
        int GetBotIdByConnectionId(string connectionId);

        /// <summary>
        /// The Ids variants below send only ids in place of the project JSON, records or variables.
        /// A bot is found by user name plus machine name, so both must match the bot's connection.
        /// </summary>
        Task SendStartWorkItemEventAsync(string userName, string machineName, int workItemId, string projectFileJson,
            CRecord[] cRecord, string statusTag);

        Task SendStartWorkItemIdsEventAsync(string userName, string machineName, int workItemId, int jobInstanceId, int botflowId,
            CRecord[] cRecord, string statusTag);

        Task SendStartJobInstancePreTaskEventAsync(string userName, string machineName, int jobId, string projectFileJson, int jobInstanceId, int botId,
            int botflowId, string statusTag, List<CVar> cVars);

        Task SendStartJobInstancePreTaskIdsEventAsync(string userName, string machineName, int jobId,
            int jobInstanceId, int botId, int botflowId, string statusTag);

        Task SendStartJobInstancePostTaskEventAsync(string userName, string machineName, int jobId, string projectFileJson,
            int jobInstanceId, int botflowId, string statusTag);

        Task SendStartJobInstancePostTaskIdsEventAsync(string userName, string machineName, int jobId, int jobInstanceId, int botflowId, string statusTag);

        /// <summary>
        /// These four return void, not Task, so callers cannot await delivery.
        /// </summary>
        void SendPauseEvent(string userName, string machineName);

        void SendContinueEvent(string userName, string machineName);

        void SendCancelEvent(string userName, string machineName);

        void SendResetBotEvent(string userName, string machineName);

        /// <summary>
        /// Sent to every connected bot with the origin of the restarted server.
        /// </summary>
        Task BroadcastRestartInitiatedEvent(string newRpaCentralOrigin);

        Task SendStatusUpdateRequest(string userName, string machineName, StatusUpdateRequest updateRequest);
    }
}
