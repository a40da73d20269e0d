/*
 * Declares one async method that maps a set of connected bot ids and a cutoff time to aggregate
 * bot status records.
 */
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain;
using Quartz;

namespace FoxCentral.Web.Services
{
    public interface IBotStatusService
    {
        Task<IEnumerable<BotAggregateStatusDto>> FilterBotsForStatusCheckAsync(HashSet<int> connectedBotIds, DateTimeOffset lastCheckTime);
    }
}
