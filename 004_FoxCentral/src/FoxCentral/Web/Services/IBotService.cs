/*
 * Bot operations used by the web layer: delete, update, role and access changes, enabling,
 * listing, installer download and version, first-bot and upgrade checks, lookups and license
 * metrics; BotService implements it.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Models.Dtos;
using Microsoft.AspNetCore.Http;

namespace FoxCentral.Web.Services;

public interface IBotService
{
    Task DeleteBot(int botId);
    Task UpdateBot(UpdateBotDto toBeUpdatedBot);
    Task UpdateBotRole(UpdateBotRoleDto objBotRole);
    Task GrantBotAccess(UpdateBotDto toBeGrantedAccessBot);
    Task EnableBot(int botId, bool enabled);
    Task<IReadOnlyList<RpaBotDto>> GetBots();
    Task DownloadBotMsi(HttpResponse httpResponse);
    Task<IReadOnlyList<RpaBotDto>> GetBotEditionBots(string username);
    /// <summary>
    /// In BotService this returns a result only in the single-bot-machine bot edition state, and
    /// throws otherwise.
    /// </summary>
    Task<bool> ValidateBotName(string botName);
    Task<BotBotflowAssociationCountDto> GetBotflowAssociationCounts(int botId, bool includeOnlyPublishedBotflows);
    Task<bool> IsFirstBot(Bot currentBot);
    Task CheckBotVersionAndSetNeedsUpgrade();
    Task<RpaBotDto?> GetBotById(int? id);
    Task<Version> GetLatestBotVersion();
    Task<RpaBotDto?> GetBot(string machineName, string username);
    Task<BotRoleLicenseMetricsDto> GetBotRoleLicenseMetrics();
}
