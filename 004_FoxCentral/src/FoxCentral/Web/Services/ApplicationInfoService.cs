/*
 * Builds an ApplicationInfoDto describing the host machine, license, endpoints, settings and
 * database capacity for a given user, and reads or writes the installation-wide values kept in the
 * first ApplicationState row. GetApplicationInfoAsync is the main entry point: it fans out to the
 * private query helpers, which all run one after another against the single injected
 * FoxCentralContext. Administrators get a fuller DTO than other users. The ApplicationState
 * methods differ when no row exists: some create it, some do nothing, one throws. GetCapacityAsync
 * and ValidateSqlConnection work below Entity Framework, through raw SQL and the database helper.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications.Job;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;
using Microsoft.EntityFrameworkCore;
using System.Management;
using System.Runtime.Versioning;
using FoxCentral.Specification;

namespace FoxCentral.Web.Services
{
    public class ApplicationInfoService : IApplicationInfoService
    {
        private readonly BotflowPermissionSettings botflowPermissionSettings;
        private readonly BuildSettings buildSettings;
        private readonly ICertificateService certificateService;
        private readonly RpaStartupConfiguration currentStartupConfiguration;
        private readonly IDatabaseHelper databaseHelper;
        /// <summary>
        /// Shared by every query and write here, so calls on one instance must not overlap; each
        /// awaits its database work before the next starts.
        /// </summary>
        private readonly FoxCentralContext dbContext;
        private readonly IDomainHelper domainHelper;
        private readonly IProductKeyMetadataAccessor licenseMetadataProvider;
        private readonly IProductKeyProvider productKeyProvider;
        private readonly IRegistryHelper registryHelper;
        private readonly LicensingApiSettings rpaApiSettings;
        private IUserService userService;
        private readonly ISqlConfigurationProvider sqlConfigurationProvider;
        private readonly InstancePageSettings instancePageSettings;

        /// <summary>
        /// Every dependency is required; a null argument throws ArgumentNullException naming that
        /// parameter, so a half-built service cannot exist.
        /// </summary>
        public ApplicationInfoService(LicensingApiSettings rpaApiSettings, BuildSettings buildSettings,
            RpaStartupConfiguration currentStartupConfiguration, IProductKeyMetadataAccessor licenseMetadataProvider,
            IProductKeyProvider productKeyProvider, ICertificateService certificateService, IDomainHelper domainHelper,
            FoxCentralContext dbContext, IUserService userService, BotflowPermissionSettings botflowPermissionSettings,
            IRegistryHelper registryHelper, IDatabaseHelper databaseHelper,
            ISqlConfigurationProvider sqlConfigurationProvider, InstancePageSettings instancePageSettings)
        {
            this.rpaApiSettings = rpaApiSettings ?? throw new ArgumentNullException(nameof(rpaApiSettings));
            this.buildSettings = buildSettings ?? throw new ArgumentNullException(nameof(buildSettings));
            this.currentStartupConfiguration = currentStartupConfiguration ??
                                               throw new ArgumentNullException(nameof(currentStartupConfiguration));
            this.licenseMetadataProvider = licenseMetadataProvider ??
                                           throw new ArgumentNullException(nameof(licenseMetadataProvider));
            this.productKeyProvider =
                productKeyProvider ?? throw new ArgumentNullException(nameof(productKeyProvider));
            this.certificateService = certificateService ?? throw new ArgumentNullException(nameof(certificateService));
            this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.userService = userService ?? throw new ArgumentNullException(nameof(userService));
            this.botflowPermissionSettings = botflowPermissionSettings ??
                                             throw new ArgumentNullException(nameof(botflowPermissionSettings));
            this.registryHelper = registryHelper ?? throw new ArgumentNullException(nameof(registryHelper));
            this.databaseHelper = databaseHelper ?? throw new ArgumentNullException(nameof(databaseHelper));
            this.sqlConfigurationProvider = sqlConfigurationProvider ??
                                            throw new ArgumentNullException(nameof(sqlConfigurationProvider));
            this.instancePageSettings = instancePageSettings ?? throw new ArgumentNullException(nameof(instancePageSettings));
        }

        /// <summary>
        /// True only when an ApplicationState row exists and its UpdatedBotflowName flag is still
        /// false. With no row it returns false, so a fresh install reports nothing to update.
        /// </summary>
        public async Task<bool> DoJobBotflowNamesNeedToBeUpdated()
        {
            var appState = await this.GetApplicationState();
            return appState is not null && !appState.UpdatedBotflowName;
        }

        /// <summary>
        /// Depends on WMI through IsWindows10, hence the Windows-only marker; username must be
        /// non-blank or an ArgumentException is thrown before any lookup.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public async Task<ApplicationInfoDto> GetApplicationInfoAsync(string username)
        {
            if (string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentException("'username' cannot be null or whitespace.", nameof(username));
            }

            // The profile, license key and SQL settings are fetched before the role check so both
            // DTO branches share the same values.
            var currentUser = await userService.GetFullUserProfile(username);
            var licenseKey = productKeyProvider.GetProductKey();
            // A key that is null, empty or only whitespace counts as not activated, e.g. "   "
            // gives false.
            var licenseActivated = !string.IsNullOrWhiteSpace(licenseKey);
            var sqlConfig = registryHelper.GetSqlConfiguration();
            var isAdvancedSqlConfigured = sqlConfigurationProvider.IsAdvancedSqlConfigured();

            // A missing profile, an invalid one, or any role other than Administrator all take the
            // restricted branch.
            if (currentUser is null || !currentUser.IsValid || currentUser.Role != UserRole.Administrator)
            {
                var applicationInfoDto = new ApplicationInfoDto
                {
                    IsWindows10 = this.IsWindows10(),
                    BuildVersion = buildSettings.BuildVersion,
                    RpaApiUrl = rpaApiSettings.BaseAddress,
                    RpaCentralUrl = currentStartupConfiguration.ServiceUrl,
                    RpaCentralPort = currentStartupConfiguration.ServicePort,
                    IsOnDomain = domainHelper.IsMachineOnDomain(),
                    HasBotflows = await GetHasBotflows(),
                    HasBots = await GetHasBots(),
                    Domain = Environment.UserDomainName,
                    CurrentUser = currentUser,
                    LicenseActivated = licenseActivated,
                    LicenseInfo = licenseMetadataProvider.GetProductKeyInformation(),
                    BotflowPermissionSetLimit = botflowPermissionSettings.PermissionSetLimit,
                    SqlConfig = sqlConfig,
                    IsAdvancedSqlConfigured = isAdvancedSqlConfigured,
                    TimeZoneInfos = this.GetTimeZoneInfos(),
                    RpacServerTimeZone = TimeZoneInfo.Local.Id,
                    InstancePageSize = instancePageSettings.PageSize,
                    AllowDesignerAccessToRPAC = await GetAllowDesignerAccessToRPAC(),
                    MaxBotflowVersions = await GetMaxBotflowVersions(),
                    EnforceMaxBotflowVersions = await EnforceMaxBotflowVersioning(),
                    UnacknowledgedNotifications = await GetUnacknowledgedNotifications(),
                    DbCapacityOverview = await GetCapacityAsync(),
                    AllowConcurrentInstances = await getShowRunMultipleBotflowInstancesCheckbox()
                };

                return applicationInfoDto;
            }
            else  // User is an administrator.
            {
                var applicationInfoDto = new ApplicationInfoDto
                {
                    IsWindows10 = this.IsWindows10(),
                    BuildVersion = buildSettings.BuildVersion,
                    CertThumbprint = currentStartupConfiguration.HttpsCertificateThumbprint,
                    RpaApiUrl = rpaApiSettings.BaseAddress,
                    LicenseKey = licenseKey,
                    LicenseInfo = licenseMetadataProvider.GetProductKeyInformation(),
                    RpaCentralUrl = currentStartupConfiguration.ServiceUrl,
                    RpaCentralPort = currentStartupConfiguration.ServicePort,
                    AutoGeneratedCert = await certificateService.GetAutoGeneratedCertificateAsync(),
                    IsOnDomain = domainHelper.IsMachineOnDomain(),
                    HasBotflows = await GetHasBotflows(),
                    HasBots = await GetHasBots(),
                    Domain = Environment.UserDomainName,
                    CurrentUser = currentUser,
                    LicenseActivated = licenseActivated,
                    BotflowPermissionSetLimit = botflowPermissionSettings.PermissionSetLimit,
                    SqlConfig = sqlConfig,
                    IsAdvancedSqlConfigured = isAdvancedSqlConfigured,
                    TimeZoneInfos = this.GetTimeZoneInfos(),
                    RpacServerTimeZone = TimeZoneInfo.Local.Id,
                    InstancePageSize = instancePageSettings.PageSize,
                    AuditRentionDays = await GetRetentionDays(),
                    AllowDesignerAccessToRPAC = await GetAllowDesignerAccessToRPAC(),
                    MaxBotflowVersions = await GetMaxBotflowVersions(),
                    EnforceMaxBotflowVersions = await EnforceMaxBotflowVersioning(),
                    UnacknowledgedNotifications = await GetUnacknowledgedNotifications(),
                    DbCapacityOverview = await GetCapacityAsync(),
                    AllowConcurrentInstances = await getShowRunMultipleBotflowInstancesCheckbox()
                };

                return applicationInfoDto;
            }
        }

        /// <summary>
        /// Takes whatever row the database returns first without ordering, so the code treats
        /// ApplicationState as a single-row table; returns null when the table is empty.
        /// </summary>
        public async Task<ApplicationState?> GetApplicationState()
        {
            var appState = await dbContext.ApplicationState.FirstOrDefaultAsync();
            return appState;
        }

        /// <summary>
        /// Reads the Version property of the first Win32_OperatingSystem instance and checks only
        /// its prefix: "10.0.19045" gives true, "6.3.9600" gives false. No instance, a WMI error or
        /// a non-string value all yield false rather than an exception.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public bool IsWindows10()
        {
            try
            {
                var mngObj = GetMngObj("Win32_OperatingSystem");
                if (mngObj is null)
                {
                    return false;
                }
                return ((string)mngObj["Version"]).StartsWith("10");
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Marks the name update as done so DoJobBotflowNamesNeedToBeUpdated turns false; with no
        /// ApplicationState row it does nothing and saves nothing.
        /// </summary>
        public async Task SetNamesHaveBeenUpdated()
        {
            var appState = await this.GetApplicationState();
            if (appState is not null)
            {
                appState.UpdatedBotflowName = true;
                await this.dbContext.SaveChangesAsync();
            }
        }

        /// <summary>
        /// Only the three listed edition ids are accepted; any other value throws before the
        /// database is touched.
        /// </summary>
        public async Task UpdateLicenseEdition(int editionId)
        {
            if (editionId != 302 &&
                editionId != 300 &&
                editionId != 301)
                throw new ArgumentException("License edition Id is invalid.");

            // Unlike the flag setters, this creates the ApplicationState row when missing. The new
            // row has UpdatedBotflowName already true, so it never asks for a name update.
            var appState = await this.dbContext.ApplicationState.FirstOrDefaultAsync();
            if (appState is null)
            {
                dbContext.ApplicationState.Add(new()
                {
                    LicenseEditionId = editionId,
                    UpdatedBotflowName = true
                });
                await this.dbContext.SaveChangesAsync();
            }
            else
            {
                appState.LicenseEditionId = editionId;
                await this.dbContext.SaveChangesAsync();
            }
        }

        /// <summary>
        /// Tests the two database connections, either from connection strings supplied by the
        /// caller or from server credentials, and reports success and error text for each database
        /// separately. A null DTO throws.
        /// </summary>
        public async Task<SqlConnectionTestResultDto> ValidateSqlConnection(SqlConnectionDto sqlConnectionDto)
        {
            sqlConnectionDto = sqlConnectionDto ?? throw new ArgumentNullException(nameof(sqlConnectionDto));

            string rpacWebConnectionString;
            string rpacKeysConnectionString;

            // In connection-string mode the helper's own check runs first; if either string fails,
            // its per-database results are returned as they are and no further connection is
            // attempted.
            if (sqlConnectionDto.UseConnectionString)
            {
                // Use provided connection strings directly
                var connectionStringTestResults = databaseHelper.ValidateConnectionStrings(
                    sqlConnectionDto.RpacWebConnectionString,
                    sqlConnectionDto.RpacKeysConnectionString);

                if (!connectionStringTestResults.RpacWebDBConnectionSuccess ||
                    !connectionStringTestResults.RpacKeysDBConnectionSuccess)
                {
                    return new()
                    {
                        RpacWebDBConnectionSuccess = connectionStringTestResults.RpacWebDBConnectionSuccess,
                        RpacWebDBConnectionError = connectionStringTestResults.RpacWebDBConnectionError,
                        RpacKeysDBConnectionSuccess = connectionStringTestResults.RpacKeysDBConnectionSuccess,
                        RpacKeysDBConnectionError = connectionStringTestResults.RpacKeysDBConnectionError
                    };
                }

                // The strings are taken as non-null only after the check above reported success
                // for both.
                rpacWebConnectionString = sqlConnectionDto.RpacWebConnectionString!;
                rpacKeysConnectionString = sqlConnectionDto.RpacKeysConnectionString!;
            }
            else
            {
                // In server mode all of server name, username and password must be non-blank; a
                // missing one throws instead of returning a failed result.
                if (string.IsNullOrWhiteSpace(sqlConnectionDto.ServerName) ||
                    string.IsNullOrWhiteSpace(sqlConnectionDto.Username) ||
                    string.IsNullOrWhiteSpace(sqlConnectionDto.Password))
                {
                    throw new ArgumentException(
                        "Server name or username or password was not provided when testing SQL connection.");
                }

                // Build connection strings from server details
                rpacWebConnectionString = databaseHelper.BuildConnectionString(
                    sqlConnectionDto.ServerName,
                    "RPACentralWeb",
                    sqlConnectionDto.Username,
                    sqlConnectionDto.Password);

                // Both databases use the same server and credentials and differ only in the
                // database name passed to the builder.
                rpacKeysConnectionString = databaseHelper.BuildConnectionString(
                    sqlConnectionDto.ServerName,
                    "RPACentralKeys",
                    sqlConnectionDto.Username,
                    sqlConnectionDto.Password);
            }

            // Validate both database connections
            var rpacWebConnectionResult = await databaseHelper.ValidateSqlConnection(rpacWebConnectionString);
            // The two databases are tested one after the other, and both are tested even when the
            // first fails, so the result always carries both outcomes.
            var rpacKeysConnectionResult = await databaseHelper.ValidateSqlConnection(rpacKeysConnectionString);

            return new()
            {
                RpacWebDBConnectionSuccess = rpacWebConnectionResult.Success,
                RpacWebDBConnectionError = rpacWebConnectionResult.Error,
                RpacKeysDBConnectionSuccess = rpacKeysConnectionResult.Success,
                RpacKeysDBConnectionError = rpacKeysConnectionResult.Error
            };
        }

        /// <summary>
        /// Only jobs that pass the not-deleted specification count, so an installation whose jobs
        /// are all deleted reports no botflows.
        /// </summary>
        private async Task<bool> GetHasBotflows()
        {
            var botflowCount = await dbContext.Jobs.Where(new JobIsNotDeletedSpecification()).CountAsync();
            return botflowCount > 0;
        }

        /// <summary>
        /// Counts every bot row with no filter; any count above zero gives true.
        /// </summary>
        private async Task<bool> GetHasBots()
        {
            var botCount = await dbContext.Bots.CountAsync();
            return botCount > 0;
        }

        /// <summary>
        /// Returns the first WMI instance of the named class, or null when the class has no
        /// instances.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private ManagementObject GetMngObj(string className)
        {
            var managementClass = new ManagementClass(className);
            var managementObjectCollection = managementClass.GetInstances();
            // The loop exits on its first item and is used only to pull one element out of the
            // collection.
            foreach (var managementObject in managementObjectCollection)
            {
                return (ManagementObject)managementObject;
            }

            return null;
        }

        /// <summary>
        /// Produces one DTO per time zone known to the host, with its display name and id, in the
        /// order the system returns them.
        /// </summary>
        private List<TimeZoneInfoDto> GetTimeZoneInfos()
        {
            var systemTimeZones = TimeZoneInfo.GetSystemTimeZones();
            var timeZoneInfoDtos = new List<TimeZoneInfoDto>();
            foreach (var timeZone in systemTimeZones)
            {
                timeZoneInfoDtos.Add(new()
                {
                    DisplayName = timeZone.DisplayName,
                    TimeZoneId = timeZone.Id
                });
            }

            return timeZoneInfoDtos;
        }

        /// <summary>
        /// Reads the Settings row with key 1; a missing row means access is not allowed. FindAsync
        /// returns an entity the context already tracks without querying again, so the repeated
        /// lookups in the settings helpers share one load.
        /// </summary>
        private async Task<bool> GetAllowDesignerAccessToRPAC()
        {
            var settings = await dbContext.Settings.FindAsync(1);
            return settings?.AllowDesignerAccessToRPAC ?? false;
        }

        /// <summary>
        /// Falls back to 50 versions when the Settings row with key 1 does not exist.
        /// </summary>
        private async Task<int> GetMaxBotflowVersions()
        {
            var settings = await dbContext.Settings.FindAsync(1);
            return settings?.MaxBotflowVersions ?? 50;
        }

        /// <summary>
        /// Returns every unacknowledged notification, highest Id first, with no limit on the count.
        /// </summary>
        private async Task<List<Notification>> GetUnacknowledgedNotifications()
        {
            return await dbContext.Notifications
                .Where(n => n.IsAcknowledged == false)
                .OrderByDescending(n => n.Id)
                .ToListAsync();
        }

        /// <summary>
        /// Enforcement is off when the Settings row with key 1 is missing.
        /// </summary>
        private async Task<bool> EnforceMaxBotflowVersioning()
        {
            var settings = await dbContext.Settings.FindAsync(1);
            return settings?.EnforceMaxBotflowVersions ?? false;
        }

        /// <summary>
        /// Reads the flag from the Settings row with key 1; a missing row gives false, and
        /// GetApplicationInfoAsync reports the value as AllowConcurrentInstances.
        /// </summary>
        private async Task<bool> getShowRunMultipleBotflowInstancesCheckbox()
        {
            var settings = await dbContext.Settings.FindAsync(1);
            return settings?.ShowRunMultipleBotflowInstancesCheckbox ?? false;
        }

        /// <summary>
        /// Sets UseApplicationName on the existing ApplicationState row; with no row it does
        /// nothing.
        /// </summary>
        public async Task SetUseApplicationName()
        {
            var appState = await GetApplicationState();
            if (appState is not null)
            {
                appState.UseApplicationName = true;
                await dbContext.SaveChangesAsync();
            }
        }

        /// <summary>
        /// Adds the given value to StartupFlags with a bitwise OR and returns the resulting flags.
        /// Only the value 1 passes validation, anything else throws InvalidOperationException.
        /// Examples: flags 0 become 1, flags 6 become 7, and flags that already include 1 stay
        /// unchanged, so repeated calls have the same effect as one.
        /// </summary>
        public async Task<int> UpdateStartupFlag(int startupBitPosition)
        {
            if (!ValidateStartupBitPosition(startupBitPosition))
            {
                throw new InvalidOperationException("Startup bit position is invalid.");
            }

            var appState = await dbContext.ApplicationState.FirstOrDefaultAsync();
            if (appState is null)
            {
                // With no ApplicationState row a new one is created holding only this value, and
                // its other fields keep their defaults.
                int startupFlag = 0;
                startupFlag |= startupBitPosition;
                dbContext.ApplicationState.Add(new() { StartupFlags = startupFlag });
                await dbContext.SaveChangesAsync();
                return startupFlag;
            }

            appState.StartupFlags |= startupBitPosition;
            await dbContext.SaveChangesAsync();
            return appState.StartupFlags;
        }

        /// <summary>
        /// Returns 0 when no ApplicationState row exists, the same as a row with no flags set.
        /// </summary>
        public async Task<int> GetStartupFlags()
        {
            var appState = await dbContext.ApplicationState.FirstOrDefaultAsync();

            return appState == null ? 0 : appState.StartupFlags;
        }

        /// <summary>
        /// Accepts exactly 1; every other value, including 0 and negatives, is rejected.
        /// </summary>
        private bool ValidateStartupBitPosition(int startupBitPosition)
        {
            if (startupBitPosition == 1) { return true; }
            return false;
        }

        /// <summary>
        /// Returns 0 when no ApplicationState row exists; it is read only for the administrator
        /// DTO.
        /// </summary>
        private async Task<int> GetRetentionDays()
        {
            var appState = await dbContext.ApplicationState.FirstOrDefaultAsync();

            return appState?.AuditLogRetentionPeriod ?? 0;
        }

        /// <summary>
        /// Zero and any positive value are accepted and negatives throw. Unlike
        /// UpdateLicenseEdition, a missing ApplicationState row throws instead of being created.
        /// </summary>
        public async Task SetAuditLogRetentionPeriod(int retentionPeriod)
        {
            if (retentionPeriod < 0)
            {
                throw new ArgumentException("Retention period is invalid.");
            }

            var appState = await dbContext.ApplicationState.FirstOrDefaultAsync();
            if (appState is null)
            {
                throw new InvalidOperationException("Application state does not exist.");
            }

            appState.AuditLogRetentionPeriod = retentionPeriod;
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// PostgreSQL's form of the capacity query: the same columns from its own catalog; it has
        /// no edition cap and shows no volume or log figures to a plain user, so those are null.
        /// </summary>
        private const string PostgreSqlCapacitySql = @"
    SELECT
        COALESCE(host(inet_server_addr()), 'localhost') AS ""ServerName"",
        current_database()                             AS ""DatabaseName"",
        (now() AT TIME ZONE 'utc')                     AS ""CapturedUtc"",
        version()                                      AS ""Edition"",
        0                                              AS ""EngineEdition"",
        0                                              AS ""IsExpressEdition"",
        0                                              AS ""IsAzureDbOrMi"",
        round(pg_database_size(current_database()) / 1048576.0, 2) AS ""DataAllocatedMb"",
        round(pg_database_size(current_database()) / 1048576.0, 2) AS ""DataUsedMb"",
        NULL::numeric AS ""DataFreeInsideMb"",
        NULL::numeric AS ""FileUsedPct"",
        NULL::numeric AS ""DbCapMb"",
        NULL::numeric AS ""DbCapUsedPct"",
        NULL::numeric AS ""DataVolumeFreeMb"",
        NULL::numeric AS ""LogVolumeFreeMb"",
        NULL::numeric AS ""TotalLogSizeMb"",
        NULL::numeric AS ""LogUsedMb"",
        NULL::numeric AS ""LogFreeMb"",
        NULL::numeric AS ""LogUsedPct"";";

        /// <summary>
        /// Runs a single capacity query over the context's own connection and maps its one result
        /// row into the DTO. If no row comes back, InvalidOperationException is thrown.
        /// </summary>
        public virtual async Task<DbCapacityOverviewDto> GetCapacityAsync()
        {
            // The T-SQL converts 8 KB pages to MB (1280 pages times 8 divided by 1024 gives 10 MB)
            // and maps max_size -1 to null, meaning unlimited. Volume and log queries sit in TRY
            // blocks, so missing permissions leave their columns null instead of failing. Log
            // stats fall back to DBCC SQLPERF. The cap is chosen in this order: the Azure or MI
            // maximum size, then 10240 MB for Express, then null if any data file is unlimited,
            // otherwise the sum of the data files' maximum sizes. For example, 5120 MB used under
            // the Express cap gives DbCapUsedPct 50.00.
            const string sql = @"
    SET NOCOUNT ON;
    SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED;

    DECLARE @edition        nvarchar(128) = CONVERT(nvarchar(128), SERVERPROPERTY('Edition'));
    DECLARE @engineEdition  int           = CONVERT(int, SERVERPROPERTY('EngineEdition')); -- 5=Azure SQL DB, 8=MI
    DECLARE @isExpress      bit           = CASE WHEN @edition LIKE '%Express%' THEN 1 ELSE 0 END;
    DECLARE @isAzureOrMI    bit           = CASE WHEN @engineEdition IN (5,8) THEN 1 ELSE 0 END;

    ;WITH df AS (
        SELECT file_id,
               type_desc,
               size_mb     = CONVERT(decimal(19,2), size * 8.0 / 1024.0),
               max_size_mb = CASE max_size WHEN -1 THEN NULL ELSE CONVERT(decimal(19,2), max_size * 8.0 / 1024.0) END,
               used_mb     = CONVERT(decimal(19,2), FILEPROPERTY(name,'SpaceUsed') * 8.0 / 1024.0)
        FROM sys.database_files
    )
    SELECT file_id, type_desc, size_mb, max_size_mb, used_mb
    INTO #files
    FROM df;

    DECLARE @data_allocated_mb decimal(19,2) = (SELECT SUM(CASE WHEN type_desc='ROWS' THEN size_mb ELSE 0 END) FROM #files);
    DECLARE @data_used_mb      decimal(19,2) = (SELECT SUM(CASE WHEN type_desc='ROWS' THEN used_mb ELSE 0 END) FROM #files);
    DECLARE @data_free_inside  decimal(19,2) = @data_allocated_mb - @data_used_mb;
    DECLARE @file_used_pct     decimal(5,2)  = CASE WHEN @data_allocated_mb > 0 THEN 100.0 * @data_used_mb / @data_allocated_mb END;

    DECLARE @data_volume_free_mb decimal(19,2) = NULL, @log_volume_free_mb decimal(19,2) = NULL;
    BEGIN TRY
        ;WITH v AS (
            SELECT d.type_desc, SUM(vs.available_bytes) AS bytes_free
            FROM sys.database_files AS d
            CROSS APPLY sys.dm_os_volume_stats(DB_ID(), d.file_id) AS vs
            GROUP BY d.type_desc
        )
        SELECT
            @data_volume_free_mb = TRY_CONVERT(decimal(19,2), (SELECT bytes_free FROM v WHERE type_desc='ROWS')/1048576.0),
            @log_volume_free_mb  = TRY_CONVERT(decimal(19,2), (SELECT bytes_free FROM v WHERE type_desc='LOG') /1048576.0);
    END TRY
    BEGIN CATCH
    END CATCH;

    DECLARE @total_log_size_mb decimal(19,4) = NULL;
    DECLARE @log_used_mb       decimal(19,4) = NULL;
    BEGIN TRY
        SELECT
            @total_log_size_mb = TRY_CONVERT(decimal(19,4), total_log_size_mb),
            @log_used_mb       = TRY_CONVERT(decimal(19,4), active_log_size_mb)
        FROM sys.dm_db_log_stats(DB_ID());
    END TRY
    BEGIN CATCH
        BEGIN TRY
            CREATE TABLE #logspace(
                database_name sysname,
                log_size_mb decimal(19,4),
                log_space_used_percent decimal(9,4),
                status int
            );
            INSERT INTO #logspace
            EXEC('DBCC SQLPERF(LOGSPACE) WITH NO_INFOMSGS');
            SELECT
                @total_log_size_mb = log_size_mb,
                @log_used_mb       = log_size_mb * (log_space_used_percent/100.0)
            FROM #logspace
            WHERE database_name = DB_NAME();
            DROP TABLE IF EXISTS #logspace;
        END TRY
        BEGIN CATCH
        END CATCH
    END CATCH;

    DECLARE @log_free_mb  decimal(19,4) = CASE WHEN @total_log_size_mb IS NOT NULL AND @log_used_mb IS NOT NULL THEN @total_log_size_mb - @log_used_mb END;
    DECLARE @log_used_pct decimal(5,2)   = CASE WHEN @total_log_size_mb > 0 THEN TRY_CONVERT(decimal(5,2), 100.0 * @log_used_mb / @total_log_size_mb) END;

    DECLARE @azure_max_size_mb decimal(19,2) =
      TRY_CONVERT(decimal(19,2), CONVERT(bigint, DATABASEPROPERTYEX(DB_NAME(), 'MaxSizeInBytes')) / 1048576.0);

    DECLARE @has_unlimited_file bit = CASE WHEN EXISTS (SELECT 1 FROM #files WHERE type_desc='ROWS' AND max_size_mb IS NULL) THEN 1 ELSE 0 END;
    DECLARE @sum_max_rows_mb decimal(19,2) = (SELECT SUM(CASE WHEN type_desc='ROWS' THEN max_size_mb ELSE 0 END) FROM #files);

    DECLARE @db_cap_mb decimal(19,2) =
        CASE
            WHEN @isAzureOrMI = 1 AND @azure_max_size_mb IS NOT NULL THEN @azure_max_size_mb
            WHEN @isExpress = 1 THEN 10240.0
            WHEN @has_unlimited_file = 1 THEN NULL
            ELSE @sum_max_rows_mb
        END;

    DECLARE @db_cap_used_pct decimal(5,2) =
        CASE WHEN @db_cap_mb IS NOT NULL AND @db_cap_mb > 0 THEN TRY_CONVERT(decimal(5,2), 100.0 * @data_used_mb / @db_cap_mb) END;

    SELECT
        ServerName         = CONVERT(sysname, SERVERPROPERTY('ServerName')),
        DatabaseName       = DB_NAME(),
        CapturedUtc        = SYSUTCDATETIME(),
        Edition            = @edition,
        EngineEdition      = @engineEdition,
        IsExpressEdition   = @isExpress,
        IsAzureDbOrMi      = @isAzureOrMI,
        DataAllocatedMb    = @data_allocated_mb,
        DataUsedMb         = @data_used_mb,
        DataFreeInsideMb   = @data_free_inside,
        FileUsedPct        = @file_used_pct,
        DbCapMb            = @db_cap_mb,
        DbCapUsedPct       = @db_cap_used_pct,
        DataVolumeFreeMb   = @data_volume_free_mb,
        LogVolumeFreeMb    = @log_volume_free_mb,
        TotalLogSizeMb     = @total_log_size_mb,
        LogUsedMb          = @log_used_mb,
        LogFreeMb          = @log_free_mb,
        LogUsedPct         = @log_used_pct;

    DROP TABLE IF EXISTS #files;";

            // Reuses the connection Entity Framework holds and opens it only when it is not
            // already open, so the raw command runs on the same connection as the context.
            var conn = this.dbContext.Database.GetDbConnection();
            if (conn.State != System.Data.ConnectionState.Open)
                await conn.OpenAsync();

            // The command and the reader are disposed at the end of the method; the connection
            // itself is left as it is.
            await using var cmd = conn.CreateCommand();
            // On PostgreSQL its own form of the query stands beside the T-SQL above.
            cmd.CommandText = this.dbContext.Database.IsNpgsql() ? PostgreSqlCapacitySql : sql;
            cmd.CommandType = System.Data.CommandType.Text;

            // Only the first row is read; both query texts produce exactly one row.
            await using var reader = await cmd.ExecuteReaderAsync();
            if (!await reader.ReadAsync())
                throw new InvalidOperationException("No capacity row returned.");

            // Conversions that use "as decimal?" give null for database NULLs, which covers the
            // columns PostgreSQL always returns as NULL. Convert.ToInt32 accepts the integer or
            // bit values either engine returns for the edition columns. The direct DateTime cast
            // needs CapturedUtc to be non-null.
            var dto = new DbCapacityOverviewDto
            {
                ServerName = reader["ServerName"] as string,
                DatabaseName = reader["DatabaseName"] as string,
                CapturedUtc = (DateTime)reader["CapturedUtc"],

                Edition = reader["Edition"] as string,
                EngineEdition = Convert.ToInt32(reader["EngineEdition"]),
                IsExpressEdition = Convert.ToInt32(reader["IsExpressEdition"]) == 1,
                IsAzureDbOrMi = Convert.ToInt32(reader["IsAzureDbOrMi"]) == 1,

                DataAllocatedMb = reader["DataAllocatedMb"] as decimal?,
                DataUsedMb = reader["DataUsedMb"] as decimal?,
                DataFreeInsideMb = reader["DataFreeInsideMb"] as decimal?,
                FileUsedPct = reader["FileUsedPct"] as decimal?,

                DbCapMb = reader["DbCapMb"] as decimal?,
                DbCapUsedPct = reader["DbCapUsedPct"] as decimal?,

                DataVolumeFreeMb = reader["DataVolumeFreeMb"] as decimal?,
                LogVolumeFreeMb = reader["LogVolumeFreeMb"] as decimal?,

                TotalLogSizeMb = reader["TotalLogSizeMb"] as decimal?,
                LogUsedMb = reader["LogUsedMb"] as decimal?,
                LogFreeMb = reader["LogFreeMb"] as decimal?,
                LogUsedPct = reader["LogUsedPct"] as decimal?
            };

            return dto;
        }

        /// <summary>
        /// A null or empty list throws. Otherwise each matching, still-unacknowledged notification
        /// is marked acknowledged in one save.
        /// </summary>
        public async Task AcknowledgeNotificationsAsync(List<int> notificationIds)
        {
            if (notificationIds is null || notificationIds.Count == 0)
            {
                throw new ArgumentException("At least one notification id must be provided.", nameof(notificationIds));
            }

            // Duplicates are removed before the query, so [4, 4, 7] filters on ids 4 and 7 only.
            var distinctNotificationIds = notificationIds.Distinct().ToList();
            // Unknown ids and notifications that are already acknowledged are skipped silently,
            // not reported.
            var notifications = await dbContext.Notifications
                .Where(notification => distinctNotificationIds.Contains(notification.Id) && !notification.IsAcknowledged)
                .ToListAsync();

            // When nothing matched, it returns without saving, so a repeated call with the same
            // ids does nothing.
            if (notifications.Count == 0)
            {
                return;
            }

            foreach (var notification in notifications)
            {
                notification.IsAcknowledged = true;
            }

            await dbContext.SaveChangesAsync();
        }
    }
}
