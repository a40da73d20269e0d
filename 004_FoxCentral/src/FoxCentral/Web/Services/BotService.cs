/*
 * Manages bot records for the web layer: deleting, renaming, granting access, enabling or
 * disabling, and changing roles, each saved through the EF Core context. When a license API key is
 * set, each of these changes except enabling or disabling is then sent to the license service
 * client, and a failed call is only logged as a warning. Under a pay-as-you-go license, role
 * changes are checked against per-role seat limits. Moving a bot out of the unattended roles
 * detaches it from its botflows and unpublishes any botflow left with no bots, unless one of them
 * is running or queued. The bot installer MSI is served from a local cached copy, proxied from the
 * CDN, or streamed from the CDN while it is cached, with a process-wide semaphore gating who
 * starts the caching download. Lookups map bots to DTOs, pick the newest reported bot version and
 * report role seat usage.
 */
using System.Net;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications.Bots;
using FoxCentral.Domain.Specifications.BotMachines;
using FoxCentral.Domain.Specifications.Job;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Coordinators;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;
using Microsoft.EntityFrameworkCore;
using Microsoft.VisualBasic;
using AuditLogEventType = FoxCentral.Domain.AuditLogEventType;

namespace FoxCentral.Web.Services
{
    /// <summary>
    /// Each public operation loads its own entities and calls SaveChangesAsync itself, so callers
    /// do not need to save or order calls beyond what each method states.
    /// </summary>
    public class BotService : IBotService
    {
        /// <summary>
        /// Shared by every query and save in this class; the role update saves twice on it, and
        /// entities loaded earlier in a call stay tracked for the later saves.
        /// </summary>
        private readonly FoxCentralContext dbContext;
        private readonly IMapper<Bot, RpaBotDto> botMapper;
        private readonly IBotDownloadHelper botDownloadHelper;
        private readonly HttpClient httpClient;
        /// <summary>
        /// Read only by IsFirstBot, which compares its ServiceUrl with "localhost".
        /// </summary>
        private readonly RpaStartupConfiguration restartConfig;
        private readonly IBotVersionHelper botVersionHelper;
        /// <summary>
        /// Used while disabling a bot to pause and terminate job instances that cannot continue
        /// without it.
        /// </summary>
        private readonly IWorkCoordinator workCoordinator;
        /// <summary>
        /// Holds the in-memory view of which job instance each bot is running and which instances
        /// allow it, queried while disabling a bot.
        /// </summary>
        private readonly IWorkTracker workTracker;
        private readonly ILogger<BotService> logger;
        private readonly ILicenseServiceClient licenseServiceClient;
        private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
        /// <summary>
        /// Static, so one semaphore is shared by every BotService instance in the process, and its
        /// initial count of 1 lets one request at a time decide whether to start caching the MSI.
        /// It is acquired only in DownloadFromCdnAndSaveFileToLocal and released through
        /// ReleaseSaveFileLock.
        /// </summary>
        private static readonly SemaphoreSlim SaveToFileLock = new SemaphoreSlim(1);

        /// <summary>
        /// Every dependency is null-checked here, so a missing registration fails at construction
        /// rather than on first use; the logger is built from the factory instead of being injected
        /// directly.
        /// </summary>
        public BotService(
            FoxCentralContext dbContext,
            IMapper<Bot, RpaBotDto> botMapper,
            IBotDownloadHelper botDownloadHelper,
            HttpClient httpClient,
            RpaStartupConfiguration restartConfig,
            IBotVersionHelper botVersionHelper,
            IWorkCoordinator workCoordinator,
            IWorkTracker workTracker,
            ILoggerFactory loggerFactory,
            ILicenseServiceClient licenseServiceClient,
            ILicenseAPIKeyProvider licenseApiKeyProvider
        )
        {
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.botMapper = botMapper ?? throw new ArgumentNullException(nameof(botMapper));
            this.botDownloadHelper =
                botDownloadHelper ?? throw new ArgumentNullException(nameof(botDownloadHelper));
            this.httpClient = httpClient ?? throw new ArgumentNullException(nameof(httpClient));
            this.restartConfig =
                restartConfig ?? throw new ArgumentNullException(nameof(restartConfig));
            this.botVersionHelper =
                botVersionHelper ?? throw new ArgumentNullException(nameof(botVersionHelper));
            this.workCoordinator =
                workCoordinator ?? throw new ArgumentNullException(nameof(workCoordinator));
            this.workTracker = workTracker ?? throw new ArgumentNullException(nameof(workTracker));
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            logger = loggerFactory.CreateLogger<BotService>();
            this.licenseServiceClient =
                licenseServiceClient ?? throw new ArgumentNullException(nameof(licenseServiceClient));
            this.licenseApiKeyProvider =
                licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
        }

        /// <summary>
        /// Only a disabled bot can be deleted; an enabled one throws InvalidOperationException
        /// before anything is removed, and an unknown id throws NotFoundException.
        /// </summary>
        public async Task DeleteBot(int botId)
        {
            var bot = await GetBot(botId);
            if (bot == null)
            {
                throw new NotFoundException("Bot does not exist");
            }

            if (bot.Enabled)
            {
                throw new InvalidOperationException("Cannot delete enabled bot.");
            }

            // Counts the bots that share this bot's machine name, including this bot itself, to
            // find out whether it is the last bot on that machine.
            var botMachineCount = await dbContext
                .Bots
                .Where(new BotHasMachineNameSpecification(new List<string> { bot.MachineName }))
                .CountAsync();
            // A count of exactly 1 means this bot is the machine's only bot, so its BotMachine
            // rows are removed in the same save. With two bots on the machine (count 2), the
            // machine rows are kept for the remaining bot.
            if (botMachineCount == 1)
            {
                var botMachinesWithDeletedBotMachineName = await dbContext
                    .BotMachine
                    .Where(new BotMachineHasMachineNameSpecification(bot.MachineName))
                    .ToListAsync();
                dbContext.BotMachine.RemoveRange(botMachinesWithDeletedBotMachineName);
            }

            // Local removal is committed before the cloud call, so a failed or skipped cloud
            // removal leaves the bot deleted here but not remotely; the failure is logged, not
            // thrown.
            dbContext.Bots.Remove(bot);
            await dbContext.SaveChangesAsync();

            if (licenseApiKeyProvider.IsSet())
            {
                var licenseAPIKey = licenseApiKeyProvider.GetAPIKey();
                var removeBotStatusCode =
                    await licenseServiceClient.RemoveBot(licenseAPIKey, botId);
                if (removeBotStatusCode != HttpStatusCode.OK)
                {
                    logger.LogWarning(
                        $"Failed to remove bot '{botId}' from cloud. Status code: {removeBotStatusCode}"
                    );
                }
            }
            else
            {
                logger.LogWarning(
                    "License API key is not set. Skipping cloud bot removal."
                );
            }
        }

        /// <summary>
        /// Granting access goes through the same rename path as UpdateBot but also clears
        /// AccessRequested and enables the bot. Unlike UpdateBot, it does not sync the name to the
        /// license service.
        /// </summary>
        public async Task GrantBotAccess(UpdateBotDto toBeGrantedAccessBot)
        {
            toBeGrantedAccessBot =
                toBeGrantedAccessBot
                ?? throw new ArgumentNullException(nameof(toBeGrantedAccessBot));
            await UpdateOrGrantBotAccess(toBeGrantedAccessBot, true);
        }

        /// <summary>
        /// Renames the bot locally first; the cloud name sync runs only after that save succeeds,
        /// and a non-OK status from the cloud is logged without undoing the local rename.
        /// </summary>
        public async Task UpdateBot(UpdateBotDto toBeUpdatedBot)
        {
            toBeUpdatedBot =
                toBeUpdatedBot ?? throw new ArgumentNullException(nameof(toBeUpdatedBot));
            await UpdateOrGrantBotAccess(toBeUpdatedBot);

            if (licenseApiKeyProvider.IsSet())
            {
                var licenseAPIKey = licenseApiKeyProvider.GetAPIKey();
                var statusCode = await licenseServiceClient.UpdateBotName(
                    licenseAPIKey,
                    toBeUpdatedBot.Id,
                    toBeUpdatedBot.Name
                );
                if (statusCode != HttpStatusCode.OK)
                {
                    logger.LogWarning(
                        $"Failed to sync bot name update to cloud for bot '{toBeUpdatedBot.Id}'. Status code: {statusCode}"
                    );
                }
            }
            else
            {
                logger.LogWarning(
                    "License API key is not set. Skipping cloud bot name sync."
                );
            }
        }

        /// <summary>
        /// Checks PayGo seat limits, applies the new role and, when the bot leaves every unattended
        /// role, detaches it from its botflows. It then saves, writes a role-updated audit event in
        /// a second save and syncs the role to the license service. Every exception is logged with
        /// its message and rethrown unchanged.
        /// </summary>
        public async Task UpdateBotRole(UpdateBotRoleDto objBotRole)
        {
            try
            {
                objBotRole = objBotRole ?? throw new ArgumentNullException(nameof(objBotRole));

                // gettting Bot from DB
                var bot = await dbContext
                    .Bots.Where(x => x.Id == objBotRole.Id)
                    .FirstOrDefaultAsync();
                // An unknown id surfaces as ArgumentNullException naming "bot", not
                // NotFoundException as in the other methods.
                if (bot == null)
                    throw new ArgumentNullException("bot");
                // Captured before the role is overwritten, because the limit check, the
                // unattended-removal test and the audit text all need the previous role.
                BotRoleType oldBotRole = bot.BotRole;
                // License data is read from the single row with Id 1; if that row is missing or
                // the model is not PayGo, the new role is applied with no seat limit check.
                var licenseInfo = await dbContext
                    .LicenseInformation
                    .FirstOrDefaultAsync(s => s.Id == 1);
                // CheckBotRoleLimit throws BotRoleLicenseLimitException when a seat is not
                // available, which exits before the bot or any job is changed, so nothing is
                // saved.
                if (licenseInfo is not null && licenseInfo.LicensingModel == Domain.LicensingModel.PayGo)
                {
                    await CheckBotRoleLimit(objBotRole.BotRole, oldBotRole, licenseInfo);
                    bot.BotRole = objBotRole.BotRole;
                }
                else
                {
                    bot.BotRole = objBotRole.BotRole;
                }
                // If we are going from U->0 or U->Dev or U->Att,
                // check if any associated job is active or running
                // and then remove the bot from those jobs if no active/running jobs.
                if (
                    oldBotRole == BotRoleType.Unattended
                    || oldBotRole == BotRoleType.Developer_Unattended
                    || oldBotRole == BotRoleType.Attended_Unattended
                )
                {
                    // The new roles that we are removing the bot from
                    // i.e. unattended is removed from the job if the new role is Dev, Att, or None (0).
                    // If the newRole is Dev_Unattended, Att_Unattended, or Unattended
                    // that means the bot is still Unattended so we don't need to remove it.
                    if (
                        objBotRole.BotRole == BotRoleType.Attended
                        || objBotRole.BotRole == BotRoleType.Developer
                        || objBotRole.BotRole == BotRoleType.None
                    )
                    {
                        // Find all jobs from the service that have this bot assigned.
                        var affectedJobs = await dbContext
                            .Jobs
                            .IncludeBots()
                            .Include(j => j.Project)
                            .Where(j => j.Bots.Any(b => b.BotId == bot.Id))
                            .ToListAsync();

                        // need to check if any of those jobs have an active/running/queued instance first
                        var hasRunningOrQueuedInstance = await HasQueuedOrRunningInstanceForBot(affectedJobs);
                        // This throw happens before any job is changed in memory, so a busy
                        // botflow blocks the whole role change, including the role assignment
                        // already made on the tracked bot, because no save has run yet.
                        if (hasRunningOrQueuedInstance)
                        {
                            throw new InvalidOperationException("This Bot (" + bot.Name + ") is currently assigned as an Unattended Bot but is currently being used by a running or queued botflow instance.  Please retry changing its Bot role once the associated botflow(s) have stopped running or been terminated.");
                        }

                        // For each affected job => remove the unattended bot
                        foreach (var job in affectedJobs)
                        {
                            // We do this if we are sure none of them are active or running...

                            // Remove this bot from the job’s bots
                            job.Bots.RemoveAll(b => b.BotId == bot.Id);

                            // write an audit log event
                            dbContext.AuditLogEvents.Add(new AuditLogEvent
                            {
                                Timestamp = DateTimeOffset.UtcNow,
                                Type = AuditLogEventType.Activity,
                                Name = AuditLogEventKind.BotRemovedFromBotflow.ToString(),
                                Description = "A bot has been removed from a botflow due to license limit enforcement",
                                DetailOne = $"Bot '{bot.Name}' removed from botflow '{job.Name}'",
                                DetailTwo = $"Role changed from '{oldBotRole}' to '{bot.BotRole}' by: {bot.UserName}",
                                ApplicationName = "RPA Central",
                                BotRole = bot.BotRole.ToString(),
                                Username = bot.UserName
                            });

                            // If job.Bots is now empty and job is published => unpublish it
                            if (!job.Bots.Any() && job.Project != null && job.Project.IsPublished)
                            {
                                // A botflow is unpublished only when its last bot was removed and
                                // its project was published; a job whose Project is null is left
                                // as is.
                                job.Project.IsPublished = false;

                                // add audit log event for unpublishing
                                dbContext.AuditLogEvents.Add(new AuditLogEvent
                                {
                                    Timestamp = DateTimeOffset.UtcNow,
                                    Type = AuditLogEventType.Activity,
                                    Name = AuditLogEventKind.BotflowUnpublished.ToString(),
                                    Description = "A botflow has been unpublished due to no remaining licensed bots",
                                    DetailOne = $"Botflow '{job.Name}' was unpublished",
                                    DetailTwo = $"No remaining licensed bots after role change by: {bot.UserName}",
                                    ApplicationName = "RPA Central",
                                    BotRole = "-",
                                    Username = bot.UserName
                                });
                            }
                        }
                    }
                }

                // Save changes to the bot's role
                await dbContext.SaveChangesAsync();

                // Add an audit log event
                dbContext.AuditLogEvents.Add(new AuditLogEvent
                {
                    Timestamp = DateTimeOffset.UtcNow,
                    Type = AuditLogEventType.Activity,
                    Name = AuditLogEventKind.BotRoleUpdated.ToString(),
                    Description = "A bot role has been manually updated",
                    DetailOne = $"Bot '{bot.Name}' role changed from '{oldBotRole}' to '{bot.BotRole}'",
                    DetailTwo = $"Updated by: {bot.UserName}",
                    ApplicationName = "RPA Central",
                    BotRole = bot.BotRole.ToString(),
                    Username = bot.UserName
                });

                // Final save
                await dbContext.SaveChangesAsync();

                // The cloud call runs only after both saves have committed, and it sends the role
                // as its integer enum value.
                if (licenseApiKeyProvider.IsSet())
                {
                    var licenseAPIKey = licenseApiKeyProvider.GetAPIKey();
                    var statusCode = await licenseServiceClient.UpdateBotRole(
                        licenseAPIKey,
                        bot.Id,
                        (int)bot.BotRole
                    );
                    if (statusCode != HttpStatusCode.OK)
                    {
                        // We don't terminate the bot at site.
                        logger.LogWarning(
                            $"Failed to sync bot role update to cloud for bot '{bot.Id}'. Status code: {statusCode}"
                        );
                    }
                }
                else
                {
                    logger.LogWarning(
                        "License API key is not set. Skipping cloud bot role sync."
                    );
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, not the stack trace; the rethrow keeps the
                // original exception for the caller.
                logger.LogError(
                    "The following error occured while trying to update the BotRole: "
                        + ex.Message.ToString()
                );
                throw;
            }
        }

        /// <summary>
        /// Returns true as soon as any job's most recent instance looks active. Only the latest
        /// instance per job (highest Id) is examined, and within it only the latest event (highest
        /// Id). An empty job list returns false.
        /// </summary>
        private async Task<bool> HasQueuedOrRunningInstanceForBot(List<Job> affectedJobs)
        {
            foreach (var job in affectedJobs)
            {
                // A job with no instances at all is skipped, so it never blocks the role change.
                if (
                    dbContext.JobInstances.Any(ji => ji.JobId == job.Id)
                )
                {
                    // get the latest JobInstance for this job
                    // and check its JobInstanceEvents
                    var jobInstance = await dbContext
                        .JobInstances
                        .Where(ji => ji.JobId == job.Id)
                        .OrderByDescending(ji => ji.Id)
                        .FirstOrDefaultAsync();

                    if (jobInstance != null)
                    {
                        // Stays null when the latest instance has no events, which the next check
                        // treats as active.
                        List<JobInstanceEvent>? jobInstanceEvents = null;
                        if (dbContext.JobInstanceEvents.Any(e => e.JobInstanceId == jobInstance.Id))
                        {
                            jobInstanceEvents = await dbContext
                                .JobInstanceEvents
                                .Where(e => e.JobInstanceId == jobInstance.Id)
                                .ToListAsync();
                        }

                        // An instance with no recorded events is treated as still in progress, so
                        // the role change is refused rather than risking removal of a bot from
                        // work that has not reported a status yet.
                        if (jobInstanceEvents == null)
                        {
                            // no events recorded for the instance, so we will stop the process here
                            return true;
                        }

                        // if the latest of the job instance events has a status code of Running or Queued, the instance is treated as active
                        var latestEventStatus = jobInstanceEvents.MaxBy(e => e.Id)!.Status;
                        // Example: events with Ids 10 (Queued), 11 (Running) and 12 (Completed)
                        // give latest status Completed, so this job does not block; if 12 were
                        // missing, Running would block.
                        if (latestEventStatus == JobInstanceEventType.Running
                            || latestEventStatus == JobInstanceEventType.Queued)
                        {
                            return true;
                        }
                    }
                }
            }

            // Reached only when every job either has no instances or has a latest instance whose
            // last event is neither Running nor Queued.
            return false;
        }

        // Helper method to enforce license limits based on role changes.
        private async Task CheckBotRoleLimit(BotRoleType newRole, BotRoleType oldRole, LicenseInformation licenseInfo)
        {
            // For Developer and Developer_Unattended roles.
            if (newRole == BotRoleType.Developer || newRole == BotRoleType.Developer_Unattended)
            {
                // A site license (flag true) lifts the cap entirely; a null or false flag with a
                // null total also skips the check, so a limit is enforced only when the flag is
                // not true and a total is set.
                if (licenseInfo.DeveloperBotSiteLic != true)
                {
                    if (licenseInfo.DeveloperBotTotalLic.HasValue)
                    {
                        // The count covers every bot whose stored role value matches, including
                        // the bot being changed if it already holds one of those roles.
                        int currentUsed = await dbContext.Bots.CountAsync(b =>
                            (int)b.BotRole == 1 || (int)b.BotRole == 4);
                        // If the bot was already assigned Developer or Developer_Unattended, adjust accordingly.
                        if (oldRole == BotRoleType.Developer || oldRole == BotRoleType.Developer_Unattended)
                        {
                            // Removes the bot's own seat when it already held a role in this
                            // group, so switching within the group is not counted twice. Example:
                            // limit 3, three bots counted including this one; 3 − 1 = 2 < 3, so
                            // the change is allowed.
                            currentUsed = currentUsed - 1;
                        }
                        // Uses >= because the new assignment needs one more seat. Example: limit 3
                        // and 3 other bots already counted gives 3 >= 3, which throws.
                        if (currentUsed >= licenseInfo.DeveloperBotTotalLic.Value)
                        {
                            throw new BotRoleLicenseLimitException("Developer", licenseInfo.DeveloperBotTotalLic.Value);
                        }
                    }
                }
            }
            // For Attended and Attended_Unattended roles.
            if (newRole == BotRoleType.Attended || newRole == BotRoleType.Attended_Unattended)
            {
                // Same rule as the developer block: the cap applies only when the site flag is not
                // true and a total is set.
                if (licenseInfo.AttendedBotSiteLic != true)
                {
                    if (licenseInfo.AttendedBotTotalLic.HasValue)
                    {
                        // Counts bots with stored role values 2 or 5; a bot moving to a role in
                        // both the attended and unattended groups is checked against each group's
                        // limit in turn.
                        int currentUsed = await dbContext.Bots.CountAsync(b =>
                            (int)b.BotRole == 2 || (int)b.BotRole == 5);
                        if (oldRole == BotRoleType.Attended || oldRole == BotRoleType.Attended_Unattended)
                        {
                            currentUsed = currentUsed - 1;
                        }
                        if (currentUsed >= licenseInfo.AttendedBotTotalLic.Value)
                        {
                            throw new BotRoleLicenseLimitException("Attended", licenseInfo.AttendedBotTotalLic.Value);
                        }
                    }
                }
            }
            // For Unattended, Attended_Unattended, and Developer_Unattended roles.
            if (newRole == BotRoleType.Unattended || newRole == BotRoleType.Attended_Unattended || newRole == BotRoleType.Developer_Unattended)
            {
                // Roles listed here can overlap the two groups above, so one role change may run
                // two of the three checks, and the first limit exceeded throws.
                if (licenseInfo.UnattendedBotSiteLic != true)
                {
                    if (licenseInfo.UnattendedBotTotalLic.HasValue)
                    {
                        int currentUsed = await dbContext.Bots.CountAsync(b =>
                            (int)b.BotRole == 3 || (int)b.BotRole == 5 || (int)b.BotRole == 4);
                        if (oldRole == BotRoleType.Unattended || oldRole == BotRoleType.Attended_Unattended || oldRole == BotRoleType.Developer_Unattended)
                        {
                            currentUsed = currentUsed - 1;
                        }
                        if (currentUsed >= licenseInfo.UnattendedBotTotalLic.Value)
                        {
                            throw new BotRoleLicenseLimitException("Unattended", licenseInfo.UnattendedBotTotalLic.Value);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Enabling only sets the flag and keeps the current role. Disabling also unpublishes
        /// botflows where this bot is the only enabled bot, ends or detaches queued work, and
        /// resets the role to None, all saved in one SaveChangesAsync at the end.
        /// </summary>
        public async Task EnableBot(int botId, bool enabled)
        {
            var bot = await GetBot(botId);
            if (bot == null)
            {
                throw new NotFoundException("Bot does not exist");
            }

            if (!enabled)
            {
                // Only published botflows are fetched here, so unpublished ones are not touched
                // when the bot is disabled.
                var jobBotflowsHaveBotAssignedTo =
                    await GetJobBotflowsThatBotIsAssignedTo(botId, true);
                var jobBotflowsBotIsTheOnlyEnabledBotAssignedTo =
                    GetJobBotflowsThatBotIsTheOnlyEnabledBotAssignedTo(
                        botId,
                        jobBotflowsHaveBotAssignedTo
                    );

                // Project is eager-loaded by GetJobBotflowsThatBotIsAssignedTo, which is why it
                // can be set here without another query.
                foreach (var job in jobBotflowsBotIsTheOnlyEnabledBotAssignedTo)
                {
                    job.Project.IsPublished = false;
                    dbContext.Jobs.Update(job);
                }

                // Read before the loop so the bot's currently active instance can be skipped
                // inside the loop and handled separately afterward.
                var botActiveJobInstanceId = workTracker.GetBotActiveJobInstanceId(botId);
                var botAllowedJobInstances = workTracker.GetBotAllowedJobInstances(botId);
                foreach (var jobInstance in botAllowedJobInstances)
                {
                    // An instance allowing exactly one bot cannot continue once this bot is
                    // disabled, so it is ended. An instance allowing several bots only loses this
                    // bot from its allowed list.
                    if (
                        jobInstance.AllowedBots.Count == 1
                        && jobInstance.JobInstanceId != botActiveJobInstanceId
                    )
                    {
                        // Pending or running instances are paused before being terminated;
                        // instances in other states are terminated directly.
                        if (
                            jobInstance.Status == Constants.QueuedJobInstanceStatus.Pending
                            || jobInstance.Status == Constants.QueuedJobInstanceStatus.Running
                        )
                        {
                            await workCoordinator.PauseJobInstanceAsync(jobInstance.JobInstanceId);
                        }

                        await workCoordinator.TerminateJobInstanceAsync(jobInstance.JobInstanceId);
                    }
                    else
                    {
                        // Example: an instance allowing bots 4 and 7, where 7 is being disabled,
                        // has count 2, so 7 is removed and the instance can still run on bot 4.
                        workTracker.TryRemoveBotFromJobInstanceAllowedBots(
                            botId,
                            jobInstance.JobInstanceId
                        );
                    }
                }

                // A value of 0 or less means the bot has no active instance; otherwise that
                // instance is always paused and then terminated, whatever its allowed-bot count.
                if (botActiveJobInstanceId > 0)
                {
                    await workCoordinator.PauseJobInstanceAsync(botActiveJobInstanceId);
                    await workCoordinator.TerminateJobInstanceAsync(botActiveJobInstanceId);
                }

                // Clearing the role frees the bot's license seats, since the seat counts in this
                // class go by stored role.
                bot.BotRole = BotRoleType.None;
            }

            bot.Enabled = enabled;
            dbContext.Bots.Update(bot);
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Maps every bot in BotsWithActivity, enabled or not, with no filtering.
        /// </summary>
        public async Task<IReadOnlyList<RpaBotDto>> GetBots()
        {
            var botDtos = new List<RpaBotDto>();

            var bots = await dbContext.BotsWithActivity.ToListAsync();
            foreach (var bot in bots)
            {
                botDtos.Add(botMapper.Map(bot));
            }

            return botDtos;
        }

        /// <summary>
        /// Returns the enabled bots for the user that match BotNeedsUpgradeSpecification(false),
        /// keeping only those whose mapped status is "Ready" or "Running botflow". A blank username
        /// throws ArgumentNullException.
        /// </summary>
        public async Task<IReadOnlyList<RpaBotDto>> GetBotEditionBots(string username)
        {
            if (string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentNullException(nameof(username));
            }

            var botDtos = new List<RpaBotDto>();

            var bots = await dbContext.EnabledBots
                .Include(b => b.BotActivity)
                .Where(new BotHasUsernameSpecification(username))
                .Where(new BotNeedsUpgradeSpecification(false))
                .ToListAsync();

            foreach (var bot in bots)
            {
                var botDto = botMapper.Map(bot);
                // Status is computed by the mapper, so this filter runs in memory after the query.
                // The comparison ignores case, so "ready" also matches.
                if (
                    string.Compare(botDto.Status, "Ready", StringComparison.InvariantCultureIgnoreCase) == 0
                    || string.Compare(botDto.Status, "Running botflow", StringComparison.InvariantCultureIgnoreCase) == 0
                )
                {
                    botDtos.Add(botDto);
                }
            }
            return botDtos;
        }

        /// <summary>
        /// Picks one of three sources. If no cached file exists and no download is in progress,
        /// this request fetches the file and caches it. If a download is in progress, the file is
        /// proxied straight from the CDN. Otherwise the cached local file is served.
        /// </summary>
        [System.Runtime.Versioning.SupportedOSPlatform("windows")]
        public async Task DownloadBotMsi(HttpResponse httpResponse)
        {
            httpResponse = httpResponse ?? throw new ArgumentNullException(nameof(httpResponse));
            // Read once so the branch choice uses one value; the caching path checks both
            // conditions again under the lock, since another request may have changed them in
            // between.
            bool isFileToBeDownloaded = botDownloadHelper.IsBotMsiFileBeingDownloaded();

            if (botDownloadHelper.DoesBotMsiFileExist() == false && isFileToBeDownloaded == false)
            {
                await DownloadFromCdnAndSaveFileToLocal(httpResponse);
            }
            else if (isFileToBeDownloaded)
            {
                await DownloadFromCdn(httpResponse);
            }
            else
            {
                await DownloadFromLocalFile(httpResponse);
            }
        }

        /// <summary>
        /// Returns true when the name is free, meaning no bot at all has it, including the bot
        /// being renamed; HasBotNameAlreadyBeenUsed instead excludes the bot's own id.
        /// </summary>
        public async Task<bool> ValidateBotName(string botName)
        {
            if (string.IsNullOrWhiteSpace(botName))
            {
                throw new ArgumentNullException(nameof(botName));
            }

            var botNameInUse = new BotHasNameSpecification(botName);

            var bot = await dbContext.Bots.Where(botNameInUse).FirstOrDefaultAsync();

            return bot == null;
        }

        /// <summary>
        /// Both counts come from the same job list. The second count is a subset of the first:
        /// botflows where this bot is the only enabled bot.
        /// </summary>
        public async Task<BotBotflowAssociationCountDto> GetBotflowAssociationCounts(int botId, bool includeOnlyPublishedBotflows)
        {
            var bot = await GetBot(botId);
            if (bot == null)
            {
                throw new NotFoundException("Bot does not exist");
            }

            var jobsHaveBotAssignedTo = await GetJobBotflowsThatBotIsAssignedTo(
                botId,
                includeOnlyPublishedBotflows
            );
            var jobsBotIsTheOnlyEnabledBotAssignedTo =
                GetJobBotflowsThatBotIsTheOnlyEnabledBotAssignedTo(botId, jobsHaveBotAssignedTo);
            return new BotBotflowAssociationCountDto
            {
                TotalBotflowsAssignedTo = jobsHaveBotAssignedTo.Count(),
                TotalBotflowsAssignedToAndBeingTheOnlyEnabledBot = jobsBotIsTheOnlyEnabledBotAssignedTo.Count,
            };
        }

        /// <summary>
        /// The semaphore is held while deciding whether this request should create the cache. It is
        /// released after the first chunk has been written to both the response and the temp file,
        /// so waiting requests are not blocked for the whole transfer. The temp file is renamed to
        /// the final MSI path at the end. On any exception, both files are deleted and the
        /// exception is rethrown.
        /// </summary>
        [System.Runtime.Versioning.SupportedOSPlatform("windows")]
        private async Task DownloadFromCdnAndSaveFileToLocal(HttpResponse httpResponse)
        {
            // The wait blocks the thread until no other request holds the semaphore;
            // saveFileLockHeld tracks whether this call still owes a release.
            SaveToFileLock.Wait();
            var saveFileLockHeld = true;
            try
            {
                // Rechecks under the lock because another request may have finished caching the
                // file while this one waited; the lock is released before streaming so other
                // requests are not held up.
                if (botDownloadHelper.DoesBotMsiFileExist())
                {
                    ReleaseSaveFileLock();
                    saveFileLockHeld = false;
                    await DownloadFromLocalFile(httpResponse);
                    return;
                }

                // A download started by another request sends this one to the CDN proxy path
                // instead of starting a second cache write.
                if (botDownloadHelper.IsBotMsiFileBeingDownloaded())
                {
                    ReleaseSaveFileLock();
                    saveFileLockHeld = false;
                    await DownloadFromCdn(httpResponse);
                    return;
                }

                // Any previous final or temp file is deleted before downloading, so the rename at
                // the end does not collide with an old copy.
                botDownloadHelper.EnsureDownloadDirectoryExists();
                botDownloadHelper.RemoveBotMsiFile();
                botDownloadHelper.RemoveTempBotMsiFile();
                var tempFilePath = botDownloadHelper.GetTempBotMsiFilePath();
                var cdnLink = botDownloadHelper.GetCdnLink();

                // A missing CDN link returns without writing a body or headers; the finally block
                // still releases the lock.
                if (string.IsNullOrWhiteSpace(cdnLink))
                {
                    logger.LogError($"Failed to get file from CDN");
                    return;
                }

                // ResponseHeadersRead lets the body be streamed chunk by chunk instead of buffered
                // whole. The temp file is created before the status check, so a failed status
                // leaves an empty temp file and skips the rename.
                using (
                    HttpResponseMessage response = await httpClient.GetAsync(
                        cdnLink,
                        HttpCompletionOption.ResponseHeadersRead
                    )
                )
                using (Stream rs = await response.Content.ReadAsStreamAsync())
                using (var fs = System.IO.File.Create(tempFilePath))
                {
                    if (false == response.IsSuccessStatusCode)
                    {
                        logger.LogError($"Failed to get file from CDN");
                        return;
                    }

                    // Headers are appended before the first body write, because they cannot be
                    // changed once the response has started.
                    AddHttpResponseHeaders(httpResponse, response);
                    var buffer = new byte[8192];
                    while (true)
                    {
                        int bytesRead = rs.Read(buffer, 0, buffer.Length);
                        if (bytesRead == 0)
                        {
                            break;
                        }

                        // Each chunk is written to the client and to the temp file at the same
                        // time, and the next read waits for both writes, so the shared buffer is
                        // not overwritten while either write is still using it.
                        var saveToHttpResponseTaskResult = httpResponse.Body.WriteAsync(
                            buffer,
                            0,
                            bytesRead
                        );
                        var saveToFileTaskResult = fs.WriteAsync(buffer, 0, bytesRead);
                        await Task.WhenAll(saveToHttpResponseTaskResult, saveToFileTaskResult);
                        // True only on the first loop pass, so the semaphore is released once,
                        // after the first chunk has been written.
                        if (saveFileLockHeld)
                        {
                            ReleaseSaveFileLock();
                            saveFileLockHeld = false;
                        }
                    }
                }

                // Renames only if the temp file is still present, which moves the finished
                // download to the path the other branches check.
                if (botDownloadHelper.DoesTempBotMsiFileExist())
                {
                    FileSystem.Rename(tempFilePath, botDownloadHelper.GetBotMsiFilePath());
                }

                return;
            }
            catch (Exception)
            {
                // Both files are deleted because a partly written file could later be served as if
                // it were complete; the rethrow passes the error to the caller.
                logger.LogError($"There was an error downloading and saving Bot MSI to local.");

                logger.LogDebug($"Deleting Bot MSI files since they could be unusable.");
                botDownloadHelper.RemoveTempBotMsiFile();
                botDownloadHelper.RemoveBotMsiFile();

                throw;
            }
            finally
            {
                // ReleaseSaveFileLock may already have run on an earlier path. The local flag
                // ensures the lock is released only if this request still holds it.
                if (saveFileLockHeld)
                {
                    ReleaseSaveFileLock();
                }
            }
        }

        /// <summary>
        /// Proxies the CDN file to the client without caching it. Only HttpRequestException is
        /// logged here before being rethrown; other exceptions pass through unlogged.
        /// </summary>
        private async Task DownloadFromCdn(HttpResponse httpResponse)
        {
            try
            {
                var cdnLink = botDownloadHelper.GetCdnLink();
                if (string.IsNullOrWhiteSpace(cdnLink))
                {
                    logger.LogError($"Failed to get file from CDN");
                    return;
                }

                using (
                    HttpResponseMessage response = await httpClient.GetAsync(
                        cdnLink,
                        HttpCompletionOption.ResponseHeadersRead
                    )
                )
                using (Stream rs = await response.Content.ReadAsStreamAsync())
                {
                    // A non-success status is only logged; the client gets no body and no copied
                    // headers.
                    if (!response.IsSuccessStatusCode)
                    {
                        logger.LogError($"Failed to get file from CDN");
                        return;
                    }

                    AddHttpResponseHeaders(httpResponse, response);
                    var buffer = new byte[8192];
                    while (true)
                    {
                        int bytesRead = rs.Read(buffer, 0, buffer.Length);
                        if (bytesRead == 0)
                        {
                            break;
                        }

                        await httpResponse.Body.WriteAsync(buffer, 0, bytesRead);
                    }
                }
            }
            catch (HttpRequestException)
            {
                logger.LogError($"There was an error downloading Bot MSI from CDN.");
                throw;
            }
        }

        /// <summary>
        /// Throws InvalidOperationException when no cached file exists. FileShare.Read lets other
        /// requests read the same file at the same time.
        /// </summary>
        private async Task DownloadFromLocalFile(HttpResponse httpResponse)
        {
            if (!botDownloadHelper.DoesBotMsiFileExist())
            {
                throw new InvalidOperationException("Bot MSI file is not ready for download.");
            }

            var filePath = botDownloadHelper.GetBotMsiFilePath();
            try
            {
                using (
                    var fs = new FileStream(
                        filePath,
                        FileMode.Open,
                        FileAccess.Read,
                        FileShare.Read
                    )
                )
                {
                    // With no upstream message, only Content-Disposition is set, using the
                    // helper's file name.
                    AddHttpResponseHeaders(httpResponse);
                    var buffer = new byte[8192];
                    while (true)
                    {
                        int bytesRead = fs.Read(buffer, 0, buffer.Length);
                        if (bytesRead == 0)
                        {
                            break;
                        }

                        await httpResponse.Body.WriteAsync(buffer, 0, bytesRead);
                    }
                }
            }
            catch (IOException)
            {
                logger.LogError($"There was an error downloading Bot MSI from local file.");
                throw;
            }
        }

        /// <summary>
        /// Shared by UpdateBot and GrantBotAccess. A name used by any other bot (different Id)
        /// throws before anything changes; keeping the bot's current name is allowed.
        /// </summary>
        private async Task UpdateOrGrantBotAccess(
            UpdateBotDto toBeUpdatedBot,
            bool botNeedsAccess = false
        )
        {
            var bot = await GetBot(toBeUpdatedBot.Id);
            if (bot == null)
            {
                throw new NotFoundException("Bot does not exist");
            }

            var botNameAlreadyUsedByAnotherBot = await HasBotNameAlreadyBeenUsed(toBeUpdatedBot);
            if (botNameAlreadyUsedByAnotherBot == true)
            {
                throw new InvalidOperationException(
                    "Bot name has already been used by another bot."
                );
            }

            // The name is always applied; access and enabled flags change only for a grant, so a
            // plain update never re-enables a disabled bot.
            bot.Name = toBeUpdatedBot.Name;
            if (botNeedsAccess == true)
            {
                bot.AccessRequested = false;
                bot.Enabled = true;
            }
            dbContext.Bots.Update(bot);
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Finds the bot by machine name and username, throwing NotFoundException if none matches.
        /// It then sets AllowStartup on the DTO from the bot's role.
        /// </summary>
        public async Task<RpaBotDto> GetBot(string machineName, string username)
        {
            if (string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentNullException(nameof(username));
            }

            if (string.IsNullOrWhiteSpace(machineName))
            {
                throw new ArgumentNullException(nameof(machineName));
            }

            var botHasMachineNameSpecification = new BotHasMachineNameSpecification(
                new List<string> { machineName }
            );
            var botHasUsernameSpecification = new BotHasUsernameSpecification(username);

            var bot = await dbContext
                .BotsWithActivity.Where(botHasMachineNameSpecification)
                .Where(botHasUsernameSpecification)
                .FirstOrDefaultAsync();

            if (bot == null)
            {
                throw new NotFoundException("Bot not found.");
            }

            var mappedBot = botMapper.Map(bot);

            // Only these four roles allow startup. Unattended, None and any other role get
            // AllowStartup false, which overrides whatever the mapper set.
            if (
                bot.BotRole == BotRoleType.Developer
                || bot.BotRole == BotRoleType.Attended
                || bot.BotRole == BotRoleType.Developer_Unattended
                || bot.BotRole == BotRoleType.Attended_Unattended
            )
            {
                mappedBot.AllowStartup = true;
            }
            else
            {
                mappedBot.AllowStartup = false;
            }

            return mappedBot;
        }

        /// <summary>
        /// Returns null for an id that does not match a bot. If building BotHasIdSpecification
        /// throws ArgumentOutOfRangeException, that is reported as NotFoundException instead.
        /// </summary>
        private async Task<Bot?> GetBot(int botId)
        {
            BotHasIdSpecification botHasIdSpecification;

            try
            {
                botHasIdSpecification = new BotHasIdSpecification(botId);
            }
            catch (ArgumentOutOfRangeException)
            {
                throw new NotFoundException("Bot Id is out of range.");
            }

            var bot = await dbContext
                .BotsWithActivity.Where(botHasIdSpecification)
                .FirstOrDefaultAsync();
            return bot;
        }

        private async Task<bool> HasBotNameAlreadyBeenUsed(UpdateBotDto bot)
        {
            var botNameInUse = new BotHasNameSpecification(bot.Name);
            // Excludes the bot's own id, so the check finds only a different bot using the name.
            var count = await dbContext.Bots.Where(botNameInUse).Where(b => b.Id != bot.Id).CountAsync();
            return count > 0;
        }

        /// <summary>
        /// Copies Content-Type, Content-Length and Content-Disposition from the upstream content
        /// headers when present, using the first value of each. When Content-Disposition is absent
        /// or there is no upstream message, a filename from the download helper is used instead.
        /// Content-Type and Content-Length have no fallback.
        /// </summary>
        private void AddHttpResponseHeaders(
            HttpResponse httpResponse,
            HttpResponseMessage? httpResponseMessage = null
        )
        {
            string[] attachmentHeaders = { "Content-Type", "Content-Length", "Content-Disposition" };
            foreach (var header in attachmentHeaders)
            {
                if (
                    httpResponseMessage != null
                    && httpResponseMessage.Content.Headers.TryGetValues(header, out var values)
                )
                {
                    httpResponse.Headers.Append(header, values.First());
                }
                else if ("Content-Disposition".Equals(header, StringComparison.OrdinalIgnoreCase))
                {
                    // Reached for Content-Disposition only, either because no upstream message was
                    // given or because it lacked that header.
                    httpResponse.Headers.Append(
                        "Content-Disposition",
                        $"filename=\"{botDownloadHelper.GetFileName()}\""
                    );
                }
            }
        }

        /// <summary>
        /// Releases only when the count is 0, so an extra call cannot raise the count above 1 and
        /// let two requests in at once.
        /// </summary>
        private void ReleaseSaveFileLock()
        {
            if (SaveToFileLock.CurrentCount == 0)
            {
                SaveToFileLock.Release();
            }
        }

        /// <summary>
        /// Both branches eager-load the job's bots and project, which later callers need to read
        /// each bot's Enabled flag and to unpublish the project.
        /// </summary>
        private async Task<IReadOnlyList<Job>> GetJobBotflowsThatBotIsAssignedTo(
            int botId,
            bool includeOnlyPublishedBotflows
        )
        {
            if (includeOnlyPublishedBotflows)
            {
                var jobs = await dbContext
                    .Jobs.IncludeBots()
                    .Include(j => j.Project)
                    .Where(new JobHasBotIdAssignedSpecification(botId))
                    .Where(new JobHasPublishedBotflowSpecification(true))
                    .ToListAsync();
                return jobs;
            }
            else
            {
                var jobs = await dbContext
                    .Jobs.IncludeBots()
                    .Include(j => j.Project)
                    .Where(new JobHasBotIdAssignedSpecification(botId))
                    .ToListAsync();
                return jobs;
            }
        }

        public async Task<bool> IsFirstBot(Bot currentBot)
        {
            currentBot = currentBot ?? throw new ArgumentNullException(nameof(currentBot));
            if (
                string.Compare(
                    restartConfig.ServiceUrl,
                    "localhost",
                    StringComparison.InvariantCultureIgnoreCase
                ) == 0
            )
            {
                var botCount = await dbContext.Bots.CountAsync();
                if (
                    botCount == 0
                    && string.Compare(
                        currentBot.MachineName,
                        Environment.MachineName,
                        StringComparison.InvariantCultureIgnoreCase
                    ) == 0
                )
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Loads every bot, computes a flag for each and passes it to SetNeedsUpgradeStatus, then
        /// saves all bots in one call after the loop.
        /// </summary>
        public async Task CheckBotVersionAndSetNeedsUpgrade()
        {
            var bots = await dbContext.Bots.ToListAsync();
            foreach (var bot in bots)
            {
                bool doesBotVersionMeetMinimumVersionRequirement = false;
                try
                {
                    // The flag is true when the version is blank or the helper reports it below
                    // the minimum. If the helper throws, for example on an unparsable version, the
                    // flag stays false.
                    doesBotVersionMeetMinimumVersionRequirement =
                        (
                            String.IsNullOrWhiteSpace(bot.Version)
                            || !botVersionHelper.DoesBotVersionMeetMinimumVersionRequirement(
                                bot.Version
                            )
                        ) == true;
                }
                catch (Exception )
                {
                    // Do nothing - default value it false
                }
                bot.SetNeedsUpgradeStatus(doesBotVersionMeetMinimumVersionRequirement);
            }
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Works in memory on jobs whose bots were eager-loaded. Example: bots A (enabled) and B
        /// (disabled) with botId A give one enabled bot, A, so the job is included; if B were
        /// enabled, it would not be.
        /// </summary>
        private IReadOnlyList<Job> GetJobBotflowsThatBotIsTheOnlyEnabledBotAssignedTo(
            int botId,
                IReadOnlyList<Job> jobBotflowsHaveBotAssignedTo
        )
        {
            var jobBotflows = new List<Job>();
            foreach (var jobBotflow in jobBotflowsHaveBotAssignedTo)
            {
                // Entries whose Bot navigation is null are skipped, so they count as not enabled.
                var jobBotflowEnabledBots = jobBotflow
                    .Bots.Where(b => b.Bot != null && b.Bot.Enabled)
                    .ToList();
                if (jobBotflowEnabledBots.Count == 1 && jobBotflowEnabledBots[0].BotId == botId)
                {
                    jobBotflows.Add(jobBotflow);
                }
            }

            return jobBotflows;
        }

        /// <summary>
        /// Returns null for a null id or an unknown bot. An id rejected by the specification still
        /// throws NotFoundException through GetBot.
        /// </summary>
        public async Task<RpaBotDto?> GetBotById(int? id)
        {
            if (!id.HasValue)
            {
                return null;
            }

            Bot? bot = await GetBot(id.Value);

            if (bot is null)
            {
                return null;
            }

            return botMapper.Map(bot);
        }

        /// <summary>
        /// Returns the highest parsable version among bots with a version set, or null if there are
        /// none. Strings that fail Version.TryParse are skipped.
        /// </summary>
        public async Task<Version?> GetLatestBotVersion()
        {
            var botHasVersionSetSpecification = new BotHasVersionSetSpecification();

            var botsWithVersionSet = await dbContext
                .Bots.Where(botHasVersionSetSpecification)
                .ToListAsync();
            if (botsWithVersionSet.Any() == false)
            {
                return null;
            }

            var versions = new List<Version>();
            foreach (var bot in botsWithVersionSet)
            {
                // A two-part string such as "1.2" parses with Build -1, so it ranks below "1.2.0".
                var parseResult = Version.TryParse(bot.Version, out var version);
                if (parseResult == true)
                {
                    versions.Add(version);
                }
            }

            if (versions.Any() == false)
            {
                return null;
            }

            // Only Major, Minor and Build are compared; versions that differ only in Revision tie,
            // and First returns whichever came first in query order, because OrderBy keeps ties in
            // their original order.
            return versions
                .OrderByDescending(v => v.Major)
                .ThenByDescending(v => v.Minor)
                .ThenByDescending(v => v.Build)
                .First();
        }
        /// <summary>
        /// Returns null unless license row 1 exists and uses PayGo. Otherwise it reports each role
        /// group's seat total, site flag and current usage, counted the same way CheckBotRoleLimit
        /// counts.
        /// </summary>
        public async Task<BotRoleLicenseMetricsDto?> GetBotRoleLicenseMetrics()
        {
            var licenseInfo = await dbContext
                .LicenseInformation
                .FirstOrDefaultAsync(x => x.Id == 1);
            if (licenseInfo == null || licenseInfo.LicensingModel != Domain.LicensingModel.PayGo)
            {
                // If there's no pay-as-you-go license info, return null.
                return null;
            }

            // Count how many bots currently use each role.
            int developerUsed = await dbContext
                .Bots
                .CountAsync(b => (int)b.BotRole == 1 || (int)b.BotRole == 4);

            // The stored role values 4 and 5 each appear in two of the three counts, so one bot
            // can add to two usage totals.
            int attendedUsed = await dbContext
                .Bots
                .CountAsync(b => (int)b.BotRole == 2 || (int)b.BotRole == 5);

            int unattendedUsed = await dbContext
                .Bots
                .CountAsync(b => (int)b.BotRole == 3 || (int)b.BotRole == 5 || (int)b.BotRole == 4);

            // Totals and site flags are copied from the license row as they are, nulls included,
            // so callers must handle a missing total.
            var dto = new BotRoleLicenseMetricsDto
            {
                DeveloperBotTotalLic = licenseInfo.DeveloperBotTotalLic,
                DeveloperBotTotalLicUsed = developerUsed,
                DeveloperBotSiteLic = licenseInfo.DeveloperBotSiteLic,

                AttendedBotTotalLic = licenseInfo.AttendedBotTotalLic,
                AttendedBotTotalLicUsed = attendedUsed,
                AttendedBotSiteLic = licenseInfo.AttendedBotSiteLic,

                UnattendedBotTotalLic = licenseInfo.UnattendedBotTotalLic,
                UnattendedBotTotalLicUsed = unattendedUsed,
                UnattendedBotSiteLic = licenseInfo.UnattendedBotSiteLic
            };

            return dto;
        }
    }
}
