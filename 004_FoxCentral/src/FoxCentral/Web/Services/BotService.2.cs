/*
 * Bot management for the web layer: deleting or archiving bots, updating details and roles,
 * granting access, enabling, listing bots through the license role filter, serving and versioning
 * the installer, and computing license metrics. Most changes are logged to the database before and
 * after, and go through the repository. Detail and role updates run the stored procedure, then
 * read the bot back. License rules come from the role manager, and the bot edition state comes
 * from the application context.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Providers;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Options;
using FoxCentral.Web.StartupConfiguration.Config.AppSettings;

namespace FoxCentral.Web.Services;

public partial class BotService : IBotService
{
    private readonly IBotHelper _botHelper;
    private readonly IBotDownloadHelper _botDownloadHelper;
    private readonly IFileProxy _fileProxy;
    private readonly IBotVersionHelper _botVersionHelper;
    private readonly IFoxRepository _repository;
    private readonly IAppLogger _appLogger;
    private readonly IApplicationContext _applicationContext;
    private readonly IUserService _userService;
    private readonly IBotLicenseEditionToRolesManager _licenseRoleManager;
    private readonly ApplicationInfoOptions _applicationInfoOptions;
    private readonly AllowNonAdfsUsersOptions _allowNonAdfsUsersOptions;
    private readonly IRpaLogger _rpaLogger;

    public BotService(IBotHelper botHelper,
        IBotDownloadHelper botDownloadHelper,
        IBotVersionHelper botVersionHelper,
        IFileProxy fileProxy,
        IFoxRepository repository,
        IAppLogger appLogger,
        IApplicationContext context,
        IUserService userService,
        IBotLicenseEditionToRolesManager licenseRoleManager,
        IOptions<ApplicationInfoOptions> applicationInfoOptions,
        IOptions<AllowNonAdfsUsersOptions> allowNonAdfsUsersOptions, 
        IRpaLogger rpaLogger)
    {
        _botHelper = botHelper;
        _botDownloadHelper = botDownloadHelper;
        _botVersionHelper = botVersionHelper;
        _repository = repository;
        _appLogger = appLogger;
        _fileProxy = fileProxy;
        _applicationContext = context;
        _userService = userService;
        _licenseRoleManager = licenseRoleManager;
        _applicationInfoOptions = applicationInfoOptions.Value;
        _allowNonAdfsUsersOptions = allowNonAdfsUsersOptions.Value;
        _rpaLogger = rpaLogger;
    }

    public async Task DeleteBot(int botId)
    {
        _appLogger.LogDbWhenSqlConnectionOpen($"DELETING BOT WITH ID: <{botId}>");

        // Looks the bot up by id, archived or not; the bot must exist, since its machine name is
        // used next.
        var userBot = await _repository.GetBotById(botId);

        var isComputerOrBotIsIstanceActivity = await _repository.IsInstalledComputerIsInInstanceActivityTable(userBot.MachineName);
        var isComputerOrBotIsInstanceJob = await _repository.IsMachineIsInstanceJob(userBot.MachineName);

        // A machine seen in any work event or job instance gets its bot archived and removed from
        // the allow-lists; otherwise the bot row is removed for good.
        if (isComputerOrBotIsIstanceActivity > 0 || isComputerOrBotIsInstanceJob > 0)
        {
            await _repository.ArchiveBot(botId);
            await _repository.RemoveBotFromJobInstances(userBot.MachineName);
            _appLogger.LogDbWhenSqlConnectionOpen("ARCHIVING BOT");
        }
        else
        {
            await _repository.RemoveUserBot(botId);

            _appLogger.LogDbWhenSqlConnectionOpen("BOT IS REMOVED PERMANENTLY");
        }

        _appLogger.LogDbWhenSqlConnectionOpen($"DELETED BOT WITH ID: <{botId}>");
    }

    public async Task UpdateBot(UpdateBotDto toBeUpdatedBot)
    {
        try
        {
            _appLogger.LogDbWhenSqlConnectionOpen($"UPDATING BOT WITH ID: <{toBeUpdatedBot.Id}>");

            // The bot is read back to confirm that it exists; the affected-row count appears only
            // in the error text.
            var updatedBot = await _repository.UpdateBot(toBeUpdatedBot);

            var bot = await _repository.GetBotById(toBeUpdatedBot.Id);

            if (bot is null)
            {
                throw new FoxException($"Attempted to update a bot, but the database did not return a valid update: RowsAffected: {updatedBot}");
            }

            _appLogger.LogDbWhenSqlConnectionOpen($"UPDATED BOT WITH ID: <{toBeUpdatedBot.Id}>");

            // Logs the requested values and the stored values side by side.
            _appLogger.LogDbWhenSqlConnectionOpen($"TO BE UPDATED BOT " +
                          $"ID: <{toBeUpdatedBot.Id}>, " +
                          $"Role Name: <{toBeUpdatedBot.RoleName}>, " +
                          $"Machine Name: <{toBeUpdatedBot.MachineName}>, " +
                          $"Status: <{toBeUpdatedBot.Status}>, " +
                          $"Enabled Status: <{toBeUpdatedBot.EnabledFlag}>");

            _appLogger.LogDbWhenSqlConnectionOpen($"UPDATED BOT " +
                          $"ID: <{bot.Id}>, " +
                          $"Role Name: <{bot.RoleName}>, " +
                          $"Machine Name: <{bot.MachineName}>, " +
                          $"Status: <{bot.Status}>, " +
                          $"Enabled Status: <{bot.EnabledFlag}>");

        }
        catch (Exception ex)
        {
            // Every failure, including the not-found case above, is logged with its stack trace
            // and rethrown as a FoxException carrying the id and the original message.
            _appLogger.LogDbWhenSqlConnectionOpen("UPDATE BOT FAILED", ex.StackTrace);

            // alert the user to unsuccessful update
            throw new FoxException($"unable to update with these details ID <{toBeUpdatedBot.Id}> because: {ex.Message}");
        }
    }

    public async Task UpdateBotRole(UpdateBotRoleDto objBotRole)
    {
        _appLogger.LogDbWhenSqlConnectionOpen($"UPDATING BOT ROLE WITH ID: <{objBotRole.Id}>");

        // Unlike UpdateBot, there is no catch here, so repository exceptions reach the caller
        // unchanged.
        var updatedBot = await _repository.UpdateBotRole(objBotRole);

        var bot = await _repository.GetBotById(objBotRole.Id);

        if (bot is null)
        {
            throw new FoxException($"Attempted to update a bot, but the database did not return a valid update: RowsAffected: {updatedBot}");
        }

        _appLogger.LogDbWhenSqlConnectionOpen($"UPDATED BOT ROLE WITH ID: <{objBotRole.Id}>");
        // Logs the stored role next to the previous and requested role names from the DTO.
        _appLogger.LogDbWhenSqlConnectionOpen($"NOW SEEING UPDATED BOT with BOT ROLE " +
                      $"ID: <{bot.Id}>, " +
                      $"Role Name: <{bot.RoleName}>, " +
                      $"Role Previous Name: <{objBotRole.previous}>, " +
                      $"UPDATED TO Role Name: <{objBotRole.RoleName}>");
    }

    public async Task GrantBotAccess(UpdateBotDto toBeGrantedAccessBot)
    {
        _appLogger.LogDbWhenSqlConnectionOpen($"UPDATING BOT WITH ID: <{toBeGrantedAccessBot.Id}>");

        var updatedBot = await _repository.UpdateBot(toBeGrantedAccessBot);

        // Zero affected rows means there is no such bot, which throws; the first call sends the
        // role as given.
        if (updatedBot != 0)
        {
            _appLogger.LogDbWhenSqlConnectionOpen($"GRANTING BOT: {toBeGrantedAccessBot.Id}, " + $"ROLE: <{toBeGrantedAccessBot.RoleName}> ", "b5d19a1c-128c-46c4-9492-84edbbb15933", "FoxCentral.Web.Services.BotService.GrantBotAccessAsync");

            var restOfBots = await _repository.GetOnlyStandardBots();

            StandardBotNames newBotRoleName;
            // Starts as Unlicensed and can only move to Active.
            var existingBotType = StandardBotNames.Unlicensed;

            // Active is chosen when any Standard bot on the same machine has the status "Active";
            // both comparisons are case-sensitive.
            foreach (var standardBot in restOfBots)
            {
                if (standardBot.MachineName.Equals(toBeGrantedAccessBot.MachineName) &&
                    standardBot.Status.Equals("Active"))
                {
                    existingBotType = StandardBotNames.Active;
                }
            }

            // With Standard bots present, the role becomes Active or Unlicensed; with none it
            // becomes Standard. E.g. two Standard bots with none active on this machine give
            // Unlicensed.
            if (restOfBots.Count > 0)
                newBotRoleName = existingBotType;
            else
                newBotRoleName = StandardBotNames.Standard;

            toBeGrantedAccessBot.RoleName = newBotRoleName.ToString();

            // A second update stores the chosen role.
            await _repository.UpdateBot(toBeGrantedAccessBot);
            _appLogger.LogDbWhenSqlConnectionOpen($"GRANTED BOT: {toBeGrantedAccessBot.Id}, " + $"ROLE: <{toBeGrantedAccessBot.RoleName}> ");
        }
        else
        {
            throw new FoxException("Could not update bot role: " + "Bot not found");
        }
    }

    public async Task EnableBot(int botId, bool enabled)
    {
        _appLogger.LogDbWhenSqlConnectionOpen($"TRYING TO TOGGLE " +
                      $"BOT: {botId}, " +
                      $"ENABLED STATUS: <{enabled}>, " +
                      $"TO: {!enabled}");

        var toBedisabledBot = await _repository.GetBotById(botId);
        // The flag goes through UpdateEntity before the license check runs, so a check that throws
        // comes after that write.
        toBedisabledBot.EnabledFlag = enabled;

        var updatedBot = await _repository.UpdateEntity(toBedisabledBot);

        _appLogger.LogDbWhenSqlConnectionOpen($"TOGGLED BOT: {updatedBot.Id}, " +
                                 $"ENABLED STATUS: <{updatedBot.EnabledFlag}>, " +
                                 $"TOGGLED: {!enabled}");

        if (_licenseRoleManager.CanNotEnableBot(
                await _repository.GetBotInfoById(botId)
                , enabled)) throw new FoxException("You could not enable any more bot with this license");
    }

    public async Task<IReadOnlyList<RpaBotDto>> GetBots()
    {
        var allBots = await _repository.GetBotDetails();
        // Returns only the bots that the license role manager lets through.
        return _licenseRoleManager.FilterBots(allBots).ToList();
    }

    public async Task DownloadBotMsi(HttpResponse httpResponse)
    {
        // Reads the whole installer into memory, then writes it to the response after an
        // attachment header that names the file.
        var fileContents = await _fileProxy.ReadAllBytesAsync(_botDownloadHelper.GetBotMsiFilePath());
        var fileName = _botDownloadHelper.GetFileName();
        httpResponse.Headers.ContentDisposition = $@"attachment;filename=""{fileName}""";
        await httpResponse.Body.WriteAsync(fileContents);

        _appLogger.LogDbWhenSqlConnectionOpen($"DOWNLOADING FOXBOT ON WEBSITE: {fileName}");
    }

    public async Task<IReadOnlyList<RpaBotDto>> GetBotEditionBots(string username)
    {
        var allBots = await _repository.GetBotDetails();
        // Applies the bot edition filter, then keeps only connected bots whose Username exactly
        // equals the given name.
        var botEditionBots = _licenseRoleManager.FilterBots(allBots, true);

        var connectedBots = new List<RpaBotDto>();

        foreach (var bot in botEditionBots)
        {
            if(bot.IsConnected && bot.Username == username)
                connectedBots.Add(bot);
        }

        return connectedBots;
    }

    public async Task<bool> ValidateBotName(string botName)
    {
        var applicationInfo = await _applicationContext.GetApplicationInfoAsync();

        // Only the single-bot-machine bot edition state gives an answer; every other state throws.
        if (applicationInfo.ApplicationState is ApplicationState.BotEditionSingleBotmachine)
            return await _repository.AllBotsInformation();

        throw new FoxException("Not allowed");
    }

    public async Task<BotBotflowAssociationCountDto> GetBotflowAssociationCounts(int botId, bool includeOnlyPublishedBotflows)
    {
        return await _repository.GetBotflowAssociationCounts(botId, includeOnlyPublishedBotflows);
    }

    public async Task<bool> IsFirstBot(Bot currentBot)
    {
        // Outside bot edition, no bot counts as the first.
        if (!ApplicationStateProvider.IsBotEdition(_applicationContext.ApplicationInfo.ApplicationState))
            return false;

        var bots = await _repository.GetBots();
        // Compares the id with the repository's first bot record.
        return bots.FirstBotRecord.Id == currentBot.Id;
    }

    public async Task CheckBotVersionAndSetNeedsUpgrade()
    {
        var bots = await _repository.GetBots();
        foreach (var bot in bots.AllBotRecords)
        {
            // Every bot record is updated, then all of them are saved in one call.
            bot.NeedsUpgrade = !_botVersionHelper.DoesBotVersionMeetMinimumVersionRequirement(bot.Version);
        }

        await _repository.UpdateBots(bots.AllBotRecords);
    }

    public async Task<RpaBotDto?> GetBotById(int? id)
    {
        // A null id returns null without a database call.
        return id == null ? null : await _repository.GetBotById((int)id);
    }

    /// <summary>
    /// Fetches the installer into the temp path when no final copy exists, reads its version and
    /// deletes the temp copy; the final copy stays for downloads. Returns FoxCentralVersion.None
    /// when no file is available.
    /// </summary>
    public async Task<Version> GetLatestBotVersion()
    {
        var version = FoxCentralVersion.None;
        var currentBotInstallerPath = _botDownloadHelper.GetCdnLink();

        if (!_botDownloadHelper.DoesBotMsiFileExist())
            await _fileProxy.DownloadFileAsync(currentBotInstallerPath, _botDownloadHelper.GetTempBotMsiFilePath());

        var comp = new WindowsInteraction();

        // The final copy is preferred, even if a temp copy exists as well.
        if (_botDownloadHelper.DoesBotMsiFileExist())
        {
            version = await comp.ExtractVersion(new Uri(_botDownloadHelper.GetBotMsiFilePath()));
        }

        else if (_botDownloadHelper.DoesTempBotMsiFileExist())
        {
            version = await comp.ExtractVersion(new Uri(_botDownloadHelper.GetTempBotMsiFilePath()));
            _botDownloadHelper.RemoveTempBotMsiFile();
        }

        return version;
    }

    public async Task<RpaBotDto?> GetBot(string machineName, string username)
    {
        // Copies the tracked Bot field by field into a DTO; returns null when no bot matches.
        var bot = await _repository.GetBotByMachineName(machineName, username);
        if (bot is not null)
        {
            return new RpaBotDto
            {
                Id = bot.Id,
                Name = bot.Name,
                RoleName = bot.RoleName,
                MachineName = bot.MachineName,
                Status = bot.Status,
                LastSeen = bot.LastSeen,
                IsConnected = bot.IsConnected,
                EnabledFlag = bot.EnabledFlag
            };
        }

        return null;
    }

    public async Task<BotRoleLicenseMetricsDto> GetBotRoleLicenseMetrics()
    {
        var licenseMetrics = new BotRoleLicenseMetricsDto();
        var badExit = false;

        // Made into a list so it can be counted twice.
        var bots = (await _repository.GetActiveBots()).Select(b => b).ToList();
        if (bots.Count > 0)
        {
            // Counts by role among the repository's active bots; an empty list leaves both counts
            // at zero.
            licenseMetrics.ProductionBots = bots.Count(x => _licenseRoleManager.IsProductionBot(x.RoleName));
            licenseMetrics.DevelopmentBots = bots.Count(x => _licenseRoleManager.IsDevelopmentBot(x.RoleName));
        }

        // Outside bot edition, the method returns early after writing the repository's total of
        // Standard bots into the metrics.
        if (!ApplicationStateProvider.IsBotEdition(_applicationContext.ApplicationInfo.ApplicationState))
        {
            var standardBotsNumTotal = await _repository.GetTotalStandardBots();
            licenseMetrics.LicensedProductionBots = licenseMetrics.DevelopmentBots = standardBotsNumTotal;
            return licenseMetrics;
        }

        // Bot edition is checked again, against freshly loaded application info; if it no longer
        // holds, only the actual counts are returned.
        var appInfo = await _applicationContext.GetApplicationInfoAsync();
        // The configuration is built from both option sets and the loaded info.
        var config = ConfigManager.Configuration(_applicationInfoOptions, _allowNonAdfsUsersOptions, _logger, appInfo);
        // The expected licensed counts come from that configuration: Standard for production,
        // Light for development.
        var expectedLicensedProductionBots = _licenseRoleManager.GetExpectedRoleCount(config, BotRoleLicenseType.Standard);
        var expectedLicensedDevelopmentBots = _licenseRoleManager.GetExpectedRoleCount(config, BotRoleLicenseType.Light);

        if (ApplicationStateProvider.IsBotEdition(appInfo.ApplicationState))
        {
            // An ADFS-only user with development licenses but no bots of their own gets
            // ProductionBots set to zero, and the licensed counts and enabling below are skipped.
            if (expectedLicensedDevelopmentBots > 0 && UserIsFromAdfs(appInfo.AllowedAuthenticationMethods))
            {
                // Counts the bots registered under the current user name.
                var botsFromCurrentUserCount = (await _repository.GetBotsFromUserAsync(_applicationContext.UserName)).Count;
                if (botsFromCurrentUserCount == 0)
                {
                    _rpaLogger.LogError($"No bots found for user '{_applicationContext.UserName}'. " +
                        $"User is an ADFS user with a Bot Standard license.");

                    // Override default Bots Engine behavior
                    licenseMetrics.ProductionBots = 0;

                    badExit = true;
                }
            }

            if (!badExit)
            {
                // Override default Bots Engine behavior
                licenseMetrics.LicensedProductionBots = expectedLicensedProductionBots;
                licenseMetrics.LicensedDevelopmentBots = expectedLicensedDevelopmentBots;

                // Enable licensed bot(s)
                await _repository.EnableUnlicensedBots(expectedLicensedProductionBots, expectedLicensedDevelopmentBots);

                // If no Standard bots are enabled after enabling, only a warning is logged; the
                // metrics are returned as they stand.
                var enabledStandardBotCount = await _repository.GetCountOfEnabledStandardBots();
                if (enabledStandardBotCount == 0)
                {
                    _rpaLogger.LogWarning($"No enabled bots found for user '{_applicationContext.UserName}'. " +
                        $"User might be an ADFS user with a Bot Standard license.");
                }
            }
        }
        return licenseMetrics;
    }
    private static bool UserIsFromAdfs(string[] allowedAuthenticationMethods)
    {
        // True only when there is exactly one method and it equals Adfs; Adfs together with any
        // other method gives false.
        return allowedAuthenticationMethods.Length == 1 &&
            allowedAuthenticationMethods[0].Equals(AuthenticationLocations.Adfs);
    }
}
