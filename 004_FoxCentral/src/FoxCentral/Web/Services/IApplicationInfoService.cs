/*
 * Application settings operations: display info, license edition and state, name-update flags, SQL
 * connection checks, startup bits, audit retention, database capacity and notification
 * acknowledgement; ApplicationInfoService implements it.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Services;

public interface IApplicationInfoService
{
    Task<ApplicationInfoDto> GetApplicationInfoAsync(string username);
    Task UpdateLicenseEdition(int editionId);
    Task<ApplicationState> GetApplicationState();
    Task<bool> DoJobBotflowNamesNeedToBeUpdated();
    Task SetNamesHaveBeenUpdated();
    Task SetUseApplicationName();
    Task<SqlConnectionTestResultDto> ValidateSqlConnection(SqlConnectionDto sqlConnectionDto);
    Task<int> UpdateStartupFlag(int startupBitPosition);
    Task<int> GetStartupFlags();
    Task SetAuditLogRetentionPeriod(int retentionPeriod);
    Task<DbCapacityOverviewDto> GetCapacityAsync();
    Task AcknowledgeNotificationsAsync(List<int> notificationIds);
}
