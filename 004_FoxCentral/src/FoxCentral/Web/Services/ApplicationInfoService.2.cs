/*
 * Application-level settings kept through the application info provider and the repository. They
 * cover display info, license edition and state, the name-update and database-name flags, startup
 * bits, audit retention, database capacity and notification acknowledgement. Several writers load
 * the info, change one field and save it back through the provider. ValidateSqlConnection instead
 * checks a connection described by a DTO and reports each capability it finds.
 */
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using FoxCentral.Web.Configuration;
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Providers;
using Microsoft.Data.SqlClient;

namespace FoxCentral.Web.Services;

public partial class ApplicationInfoService : IApplicationInfoService
{
    private readonly IApplicationInfoProvider _applicationInfoProvider;
    private readonly IFoxRepository _repository;
    private readonly Microsoft.Extensions.Logging.ILogger _logger;
    private readonly IAppSettingsManipulationService _appSettingsService;

    public ApplicationInfoService(IApplicationInfoProvider applicationInfoProvider, IFoxRepository repository,
        Microsoft.Extensions.Logging.ILogger<ApplicationInfoService> logger,
        IAppSettingsManipulationService appSettingsService)
    {
        _applicationInfoProvider = applicationInfoProvider;
        _repository = repository;
        _logger = logger;
        _appSettingsService = appSettingsService;
    }

    public async Task<ApplicationInfoDto> GetApplicationInfoAsync(string username)
    {
        var info = await _applicationInfoProvider.GetApplicationInfoAsync();
        // Maps the stored info for the given username, and WhoAmI echoes that name back.
        return MapApplicationInfoDto(info, username);
    }

    public async Task UpdateLicenseEdition(int editionId)
    {
        await _repository.UpdateLicenseEdition(editionId);
    }

    public async Task<ApplicationState> GetApplicationState()
    {
        _logger.LogInformation("Getting Application State.");
        return await _repository.GetApplicationState();
    }

    public async Task<bool> DoJobBotflowNamesNeedToBeUpdated()
    {
        _logger.LogInformation("Checking if job and botflow names need to be updated.");
        var appInfo = await _applicationInfoProvider.GetApplicationInfoAsync();
        // True only for a fresh database whose name update has not run yet.
        return appInfo.IsFreshDatabase && !appInfo.HasCompletedNameUpdate;
    }

    public async Task SetNamesHaveBeenUpdated()
    {
        _logger.LogInformation("Indicating in database that job and botflow names have been updated.");
        var appInfo = await _applicationInfoProvider.GetApplicationInfoAsync();
        appInfo.HasCompletedNameUpdate = true;
        await _applicationInfoProvider.UpdateApplicationInfo(appInfo);
    }

    public async Task SetUseApplicationName()
    {
        _logger.LogInformation("Indicating in database to use application name.");
        var appInfo = await _applicationInfoProvider.GetApplicationInfoAsync();
        // Stores the enum member's name as text.
        appInfo.DBNameToUse = ApplicationNames.DbName.solution_dbname.ToString();
        await _applicationInfoProvider.UpdateApplicationInfo(appInfo);
    }

    private static ApplicationInfoDto MapApplicationInfoDto(ApplicationInfo info, string username)
    {
        // HashedLicenseKey is the Base64 of the MD5 of the key, upper-cased in the current culture
        // and UTF-8 encoded, so it is always 24 characters long. AuthMethodsHash joins the methods
        // with hyphens, e.g. A and B give "A-B".
        return new ApplicationInfoDto
        {
            LicensedTo = info.LicenseKey,
            WorkingDirectory = info.WorkingDirectory ?? String.Empty,
            MachineName = info.MachineName,
            WhoAmI = username,
            HashedLicenseKey =
                Convert.ToBase64String(
                    MD5.HashData(new UTF8Encoding().GetBytes(info.LicenseKey.ToUpper(CultureInfo.CurrentCulture)))),
            HasCompletedNameUpdate = info.HasCompletedNameUpdate,
            DbNameToUse = info.DBNameToUse ?? string.Empty,
            HasBeenAddedToWhitelist = info.IsWhitelistedInAppLocker,
            AuthMethodsHash = string.Join("-", info.AllowedAuthenticationMethods)
        };
    }

    public async Task<SqlConnectionTestResultDto> ValidateSqlConnection(SqlConnectionDto sqlConnectionDto)
    {
        var connectionBuilder = BuildSqlConnectionStringBuilder(sqlConnectionDto);
        var resultDto = new SqlConnectionTestResultDto();

        // Server and database names are required, and without integrated security so are both user
        // id and password; otherwise InvalidSettings is returned without trying to connect.
        if (string.IsNullOrEmpty(connectionBuilder.DataSource) ||
            string.IsNullOrEmpty(connectionBuilder.InitialCatalog) ||
            (!connectionBuilder.IntegratedSecurity &&
             (string.IsNullOrEmpty(connectionBuilder.UserID) || string.IsNullOrEmpty(connectionBuilder.Password))))
            return new SqlConnectionTestResultDto { ErrorMessage = ErrorMessages.InvalidSettings };

        try
        {
            using var connection = new SqlConnection(connectionBuilder.ConnectionString);
            // Only the existence check uses this connection; the other checks take just the
            // database name and run one after another.
            resultDto.DatabaseExists = await DatabaseFound(connectionBuilder.InitialCatalog, connection);
            resultDto.CanRetrieve = await CanRetrieveSettings(connectionBuilder.InitialCatalog);
            resultDto.CanUpdate = await CanUpdateSettings(connectionBuilder.InitialCatalog);
            resultDto.CanCreateObject = await CanCreateObject(connectionBuilder.InitialCatalog);
            resultDto.CanDeleteObject = await CanDeleteObject(connectionBuilder.InitialCatalog);
            resultDto.ProductFlags = connectionBuilder.ProductFlag;
            return resultDto;
        }
        catch (SqlException ex)
        {
            // Any SqlException raised during the checks becomes a message chosen by its error
            // number; results already set stay in the DTO.
            resultDto.ErrorMessage = GetErrorMessage(ex.Number);
            return resultDto;
        }
    }

    public async Task<int> UpdateStartupFlag(int startupBitPosition)
    {
        var info = await _applicationInfoProvider.GetApplicationInfoAsync();
        // Sets one bit and keeps the others, e.g. position 3 ORs in 8. The shift count is taken
        // modulo 32, so position 32 sets bit 0.
        info.StartupBit |= (1 << startupBitPosition);
        _logger.LogInformation($"[Database Update] StartupBit updated to {info.StartupBit}");
        await _applicationInfoProvider.UpdateApplicationInfo(info);
        // Returns the whole bit set after saving.
        return info.StartupBit;
    }

    public async Task<int> GetStartupFlags()
    {
        return (await _applicationInfoProvider.GetApplicationInfoAsync()).StartupBit;
    }

    public async Task SetAuditLogRetentionPeriod(int retentionPeriod)
    {
        // The appsettings file is changed before the database copy.
        _appSettingsService.UpdateAuditLogRetentionPeriod(retentionPeriod);
        var info = await _applicationInfoProvider.GetApplicationInfoAsync();
        info.AuditLogPurgeInterval = retentionPeriod;
        await _applicationInfoProvider.UpdateApplicationInfo(info);
    }

    public async Task<DbCapacityOverviewDto> GetCapacityAsync()
    {
        // The two repository values are read one after the other.
        var dbCapacityOverviewDto = new DbCapacityOverviewDto
        {
            Usage = await _repository.GetDbSpaceUsageInKB(),
            Capacity = await _repository.GetDbCapacityInKB()
        };

        return dbCapacityOverviewDto;
    }

    public async Task AcknowledgeNotificationsAsync(List<int> notificationIds)
    {
        // Fetch all notifications in one query
        var notifications = await _repository.GetNotificationsByIdAsync(notificationIds);

        // An empty result returns early, so nothing is saved.
        if (notifications.Count == 0)
            return;

        foreach (var notification in notifications)
        {
            // Only notifications not yet acknowledged are logged; all of them are marked and then
            // saved in one call.
            if (!notification.HasBeenAcknowledged)
            {
                _logger.LogInformation(
                    $"[Notification Framework] Acknowledging notification {notification.FriendlyId}");
            }

            notification.HasBeenAcknowledged = true;
        }

        await _repository.SaveNotifications(notifications);
    }
}
