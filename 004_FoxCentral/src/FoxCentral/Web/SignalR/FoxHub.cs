/*
 * Accepts SignalR connections from bots and handles the lifecycle events they report while running
 * work. On connect, the bot's identity comes from the authenticated user name, request headers and
 * the remote IP. A bot record is then found or created inside a serializable transaction, and the
 * connection is registered in connectionLookupService only when the bot needs no upgrade and its
 * IP matches. Every event handler resolves the calling bot through that connection mapping, so the
 * mapping must exist before handlers can identify a bot. Most handlers run inside
 * RestartGate.Access(), check status tags against workTracker, delegate state changes to
 * workCoordinator, write an audit entry, and log then rethrow any exception.
 */
using System.Net;
using System.DirectoryServices.AccountManagement;
using System.Diagnostics.CodeAnalysis;
using System.Net.Sockets;
using System.Text;
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.Bots;
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotRole;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Coordinators;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Services;
using FoxCentral.Web.StateManagement;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.SignalR;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Storage;
using Microsoft.Extensions.Logging;
using Constants = FoxCentral.Web.Constants;
using NorroVex;
using FoxCentral.Integration.Models;

namespace FoxCentral.Web.SignalR
{
    /// <summary>
    /// Bots call the public methods below by name over their hub connection. Any state that
    /// outlives a single call sits in the injected services, not in fields of this class.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class FoxHub : Hub
    {
        #region Vars and Ctor

        /// <summary>
        /// Used to read bots, work items and users, and saved directly by the connect, disconnect
        /// and work-item-started paths.
        /// </summary>
        private readonly FoxCentralContext dbContext;
        /// <summary>
        /// Maps SignalR connection ids to bots. OnConnectedAsync fills it and OnDisconnectedAsync
        /// clears it, and every event handler gets its bot id from it.
        /// </summary>
        private readonly IBotConnectionLookupService connectionLookupService;
        /// <summary>
        /// Carries out work item, job instance and bot state changes, and decides which work a bot
        /// receives next.
        /// </summary>
        private readonly IWorkCoordinator workCoordinator;
        /// <summary>
        /// Tracks the status tag each bot is expected to report per job instance; handlers consult
        /// it to check tags and drop them once work is finished.
        /// </summary>
        private readonly IWorkTracker workTracker;
        /// <summary>
        /// Builds the WorkEvent entity that WorkItemStarted stores.
        /// </summary>
        private readonly IJobHelper jobHelper;
        /// <summary>
        /// Told about each newly created bot during connect.
        /// </summary>
        private readonly IStateManagerClient stateManagerClient;
        /// <summary>
        /// Decides whether an unknown machine and user pair may be registered as a new bot.
        /// </summary>
        private readonly ILicenseRulesService licenseRulesService;
        /// <summary>
        /// Supplies first and last names when the stored user record lacks them.
        /// </summary>
        private readonly IActiveDirectoryContextHelper activeDirectoryContextHelper;
        private readonly IBotService botService;
        /// <summary>
        /// Checks a reported bot version against the minimum version requirement.
        /// </summary>
        private readonly IBotVersionHelper botVersionHelper;
        /// <summary>
        /// Checks that the reported machine name agrees with the connection's remote IP address.
        /// </summary>
        private readonly IBotHelper botHelper;
        /// <summary>
        /// Every connect, disconnect and work item event is written to the audit log through this
        /// service.
        /// </summary>
        private readonly IAuditLogService auditLogService;
        private readonly ILogger<FoxHub> logger;
        /// <summary>
        /// Together with the key provider, pushes newly created bots to the license service once a
        /// key is set.
        /// </summary>
        private readonly ILicenseServiceClient licenseServiceClient;
        private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
        /// <summary>
        /// Every dependency is required; a null argument throws ArgumentNullException. The logger
        /// is created from the factory rather than injected directly.
        /// </summary>
        public FoxHub(
            FoxCentralContext dbContext,
            IBotConnectionLookupService connectionLookupService,
            IWorkCoordinator workCoordinator,
            IWorkTracker workTracker,
            IJobHelper jobHelper,
            IStateManagerClient stateManagerClient,
            ILicenseRulesService licenseRulesService,
            IActiveDirectoryContextHelper activeDirectoryContextHelper,
            IBotService botService,
            IBotVersionHelper botVersionHelper,
            IBotHelper botHelper,
            IAuditLogService auditLogService,
            ILoggerFactory loggerFactory,
            ILicenseServiceClient licenseServiceClient,
            ILicenseAPIKeyProvider licenseApiKeyProvider)
        {
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.connectionLookupService = connectionLookupService ?? throw new ArgumentNullException(nameof(connectionLookupService));
            this.workCoordinator = workCoordinator ?? throw new ArgumentNullException(nameof(workCoordinator));
            this.workTracker = workTracker ?? throw new ArgumentNullException(nameof(workTracker));
            this.jobHelper = jobHelper ?? throw new ArgumentNullException(nameof(jobHelper));
            this.stateManagerClient = stateManagerClient ?? throw new ArgumentNullException(nameof(stateManagerClient));
            this.licenseRulesService = licenseRulesService ?? throw new ArgumentNullException(nameof(licenseRulesService));
            this.activeDirectoryContextHelper = activeDirectoryContextHelper ?? throw new ArgumentNullException(nameof(activeDirectoryContextHelper));
            this.botService = botService ?? throw new ArgumentNullException(nameof(botService));
            this.botVersionHelper = botVersionHelper ?? throw new ArgumentNullException(nameof(botVersionHelper));
            this.botHelper = botHelper ?? throw new ArgumentNullException(nameof(botHelper));
            this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
            // Reassigned to itself only so the null check runs before CreateLogger is called on
            // it.
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            logger = loggerFactory.CreateLogger<FoxHub>();
            this.licenseServiceClient = licenseServiceClient ?? throw new ArgumentNullException(nameof(licenseServiceClient));
            this.licenseApiKeyProvider = licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
        }

        #endregion
        #region Hub Overrides
        /// <summary>
        /// Identifies the bot, records its activity, and registers the connection only for bots
        /// that are accepted.
        /// </summary>
        public override async Task OnConnectedAsync()
        {
            // These locals are declared outside the try so the values read inside it stay usable
            // after it.
            string userName;
            string botVersion;
            string addedBy;
            bool machineNameVerified;
            string machineName;
            string? botName;
            try
            {
                // The user name comes from the authenticated identity of the connection, not from
                // a header.
                userName = CurrentConnectionUserName();
                (machineNameVerified, machineName) = await CurrentConnectionMachineName();
                botVersion = CurrentConnectionBotVersion();
                // May query the database and Active Directory, and may save user name changes,
                // before the bot itself is processed.
                addedBy = CurrentConnectionAddedByName();
                // Null when the name header fails validation.
                botName = await CurrentConnectionBotName();
            }
            catch (Exception e)
            {
                // If any identity step throws, this message, with the exception type, message and
                // stack trace, is the only result.
                var str = new StringBuilder()
                        .Append("A bot attempted to connect, but RPA Central was unable to verify the username and machine name associated with it.")
                        .Append(" Please ensure RPA Central is installed on a domain-joined network.")
                        .Append(Environment.NewLine)
                        .Append($"Error: {e?.GetType()}{e?.Message}")
                        .Append(Environment.NewLine)
                        .Append($"Stack track: {e?.StackTrace}")
                        .ToString();

                // Returning here skips the bot update, the connection registration and
                // base.OnConnectedAsync, so later calls from this connection have no bot mapping.
                logger.LogCritical(str);
                return;
            }

            // The verified flag is inverted into ipMismatch: a verified machine name stores false,
            // and a failed check stores true.
            var currentBot = await UpdateBotActivityAsync(
                userName, machineName, botVersion, addedBy, botName, !machineNameVerified);

            // A null bot means it was unknown and licensing refused a new one. Bots flagged for
            // upgrade or IP mismatch are still saved but never registered, so they cannot be
            // identified by handlers.
            if (currentBot != null && !currentBot.NeedsUpgrade && !currentBot.IpMismatch)
            {
                // This mapping is what every later hub call from this connection uses to find its
                // bot id.
                connectionLookupService.AddConnection(currentBot, Context.ConnectionId);
                // Lets the coordinator line up its in-memory view with the bot that has just
                // reconnected.
                await workCoordinator.ReconcileBotStateOnReconnect(currentBot);

                logger.LogInformation($"Connection established with bot {userName}/{machineName}");

                // The audit entry is written only for accepted bots; rejected connections leave
                // only the database update.
                await auditLogService.SaveLogEventSentFromInternal(
                    new AuditLogInternalEventDto
                    {
                        AuditLogKind = AuditLogEventKind.BotConnect,
                        DetailOne = $"BotId: {currentBot.Id} BotName: {currentBot.Name}",
                        Username = Context.User.Identity.Name
                    });

                // Called only on the accepted path, after registration and auditing.
                await base.OnConnectedAsync();
            }
        }

        /// <summary>
        /// Records the bot's last activity, drops the connection mapping and logs the loss. SignalR
        /// passes a null exception for a normal close.
        /// </summary>
        public override async Task OnDisconnectedAsync(Exception e)
        {
            // The base call runs first; the connection id is still readable from Context
            // afterwards.
            await base.OnDisconnectedAsync(e);

            // The lookup must happen before RemoveConnection below, which drops the mapping this
            // relies on.
            var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);
            var currentBot = await dbContext
                .BotsWithActivity
                .FirstOrDefaultAsync(new BotHasIdSpecification(botId));

            // Stays "Unknown" when the connection was never mapped to a stored bot, for example
            // after a rejected connect.
            string botInfo = "Unknown";
            if (currentBot != null)
            {
                botInfo = $"{currentBot.Name} having bot id {currentBot.Id}, machine name {currentBot.MachineName}, username {currentBot.UserName}";
                // The activity time is updated on disconnect as well as on connect, so the stored
                // value reflects the last contact either way.
                currentBot.UpdateBotActivity();
                await dbContext.SaveChangesAsync();
            }

            connectionLookupService.RemoveConnection(Context.ConnectionId);

            // The audit entry is written even when no bot was found; the id and name then appear
            // empty.
            await auditLogService.SaveLogEventSentFromInternal(
                new AuditLogInternalEventDto
                {
                    AuditLogKind = AuditLogEventKind.BotDisconnect,
                    DetailOne = $"BotId: {currentBot?.Id} BotName: {currentBot?.Name}",
                    Username = Context.User!.Identity!.Name
                });

            // Logged at error level for every disconnect; on a normal close the error parts are
            // empty because e is null.
            logger.LogError(
                $"Connection lost with bot {botInfo} (connection {Context.ConnectionId}){Environment.NewLine}Error: {e?.Message}{Environment.NewLine}{e?.InnerException?.Message}");
        }
        #endregion

        #region Event Handlers
        /// <summary>
        /// Stores a Start work event for the reporting bot and audits it. An unknown workItemId
        /// makes FirstAsync throw, and the exception is logged and rethrown to the caller.
        /// </summary>
        public async Task WorkItemStarted(int workItemId, string statusTag)
        {
            try
            {
                // The handler body runs inside the scope returned by RestartGate.Access(), which
                // is disposed when the block exits, including through an exception.
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Work item started event received for work item {workItemId} - {statusTag}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);
                    // The work item is loaded only to learn its job instance, which the tag check
                    // and the audit entry need.
                    var workItemJobInstance = await dbContext.WorkItems.FirstAsync(x => x.Id == workItemId);
                    var jobInstanceId = workItemJobInstance.JobInstanceId;

                    // An unexpected tag only produces a warning; the start event is still
                    // recorded.
                    if (!workTracker.IsReportedStatusTagExpectedForBot(botId, statusTag, jobInstanceId))
                    {
                        logger.LogWarning(
                        $"Bot {botId} had an unexpected status tag: {statusTag}");
                    }

                    // The event is saved before the audit entry is written, so if auditing throws
                    // the event stays stored while the caller still receives the error.
                    var workEvent = jobHelper.CreateWorkEvent(botId, workItemId, WorkEventType.Start);

                    dbContext.WorkEvents.Add(workEvent);

                    await dbContext.SaveChangesAsync();
                    // A null status tag is stored as an empty detail.
                    await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                    {
                        AuditLogKind = AuditLogEventKind.WorkitemStart,
                        DetailOne = $"Work Item Id: {workItemId} botId: {botId} InstanceId: {jobInstanceId}",
                        DetailTwo = statusTag ?? "",
                        Username = Context.User!.Identity!.Name,
                    });
                }
            }
            catch (Exception e)
            {
                // All handlers in this region follow this pattern: log the message and stack
                // trace, then rethrow so the bot sees the failure.
                logger.LogError("Work item started encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Closes a work item and then asks for the bot's next item in the same job instance.
        /// Records are optional and are passed through to the coordinator unchanged.
        /// </summary>
        public async Task WorkItemCompleted(int workItemId, string statusTag, string newStatus,
            IEnumerable<CRecord>? records = null)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation($"Work item completed event received for work item {workItemId} - {statusTag}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);
                    var workItemJobInstance = await dbContext.WorkItems.FirstAsync(x => x.Id == workItemId);
                    var jobInstanceId = workItemJobInstance.JobInstanceId;

                    // When the tag check passes, the tag is removed because the bot has finished
                    // with it; otherwise it stays tracked and a warning is logged.
                    if (workTracker.CheckStatusTagOnCompletedItem(botId, statusTag, newStatus, jobInstanceId))
                    {
                        // The bot is finished with these status tags, no need for further consideration is jobUniqueStateMap
                        workTracker.RemoveBotCurrentTag(botId, jobInstanceId);
                    }
                    else
                    {
                        logger.LogWarning(
                            $"Bot {botId} had an unexpected status tag: {statusTag}");
                    }

                    // The item is finished with an End event before any new work is requested.
                    await workCoordinator.FinishWorkItemAsync(botId, workItemId, jobInstanceId, WorkEventType.End, null,
                        records);
                    await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                    {
                        AuditLogKind = AuditLogEventKind.WorkitemComplete,
                        DetailOne = $"Work Item Id: {workItemId} botId: {botId} InstanceId: {jobInstanceId}",
                        DetailTwo = statusTag ?? "",
                        Username = Context.User!.Identity!.Name,
                    });

                    // Runs only after finishing and auditing succeed; an exception in either step
                    // skips assignment for this call.
                    await workCoordinator.AssignNextWorkToBot(jobInstanceId, botId);
                }
            }
            catch (Exception e)
            {
                logger.LogError("Work item completed encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Records that the job instance pretask started on the reporting bot. It touches no
        /// database entities directly: it sends a bot event and then updates the coordinator's
        /// local status.
        /// </summary>
        public async Task JobInstancePreTaskStarted(int jobInstanceId, string statusTag)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Job instance pretask started for job instance {jobInstanceId} - {statusTag}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);

                    // Like the other start handlers, an unexpected tag is only a warning and
                    // processing continues.
                    if (!workTracker.IsReportedStatusTagExpectedForBot(botId, statusTag, jobInstanceId))
                    {
                        logger.LogWarning(
                        $"Bot {botId} had an unexpected status tag: {statusTag}");
                    }

                    await workCoordinator.SendBotEvent(jobInstanceId, botId, BotEventType.PreTaskStarted, null);

                    // The local status changes after the event is sent, so a failure while sending
                    // leaves it unchanged.
                    workCoordinator.UpdateLocalBotStatus(jobInstanceId, botId,
                        Constants.JobInstanceBotStatus.PreTaskStarted);
                }
            }
            catch (Exception e)
            {
                logger.LogError("Job instance pre task encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }


        /// <summary>
        /// Handles pretask completion the same way WorkItemCompleted handles tags, then lets the
        /// coordinator finish the pretask for this bot.
        /// </summary>
        public async Task JobInstancePreTaskCompleted(int jobInstanceId, string statusTag, string newStatus)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Job instance pretask completed event received for job instance {jobInstanceId} - {statusTag}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);

                    if (workTracker.CheckStatusTagOnCompletedItem(botId, statusTag, newStatus, jobInstanceId))
                    {
                        // The bot is finished with these status tags, no need for further consideration is jobUniqueStateMap
                        workTracker.RemoveBotCurrentTag(botId, jobInstanceId);
                    }
                    else
                    {
                        logger.LogWarning(
                            $"Bot {botId} had an unexpected status tag: {statusTag}");
                    }

                    // The completion event is sent before FinishJobInstancePreTask runs, so an
                    // exception there still leaves the event sent.
                    await workCoordinator.SendBotEvent(jobInstanceId, botId, BotEventType.PreTaskComplete, null);
                    await workCoordinator.FinishJobInstancePreTask(jobInstanceId, botId);
                }
            }
            catch (Exception e)
            {
                logger.LogError("Job instance pre task completed encountered an error: " + e.Message + ", " +
                                e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Mirror of JobInstancePreTaskStarted for the post task, with PostTaskStarted as both the
        /// event and the local status.
        /// </summary>
        public async Task JobInstancePostTaskStarted(int jobInstanceId, string statusTag)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Job instance post task started event received for job instance {jobInstanceId} - {statusTag}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);

                    if (!workTracker.IsReportedStatusTagExpectedForBot(botId, statusTag, jobInstanceId))
                    {
                        logger.LogWarning(
                        $"Bot {botId} had an unexpected status tag: {statusTag}");
                    }

                    await workCoordinator.SendBotEvent(jobInstanceId, botId, BotEventType.PostTaskStarted, null);

                    workCoordinator.UpdateLocalBotStatus(jobInstanceId, botId,
                        Constants.JobInstanceBotStatus.PostTaskStarted);
                }
            }
            catch (Exception e)
            {
                logger.LogError("Job instance post task started encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Finishes the post task with the bot's output variables, then offers the bot new work if
        /// it qualifies.
        /// </summary>
        public async Task JobInstancePostTaskCompleted(int jobInstanceId, string statusTag, string newStatus,
            List<CVar>? outputVars)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Job instance post task completed event received for job instance {jobInstanceId} - {statusTag}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);

                    if (workTracker.CheckStatusTagOnCompletedItem(botId, statusTag, newStatus, jobInstanceId))
                    {
                        // The bot is finished with these status tags, no need for further consideration is jobUniqueStateMap
                        workTracker.RemoveBotCurrentTag(botId, jobInstanceId);
                    }
                    else
                    {
                        logger.LogWarning(
                            $"Bot {botId} had an unexpected status tag: {statusTag}");
                    }

                    await workCoordinator.SendBotEvent(jobInstanceId, botId, BotEventType.PostTaskCompleted, null);

                    // Starts as an empty list, so a null outputVars still reaches the coordinator
                    // as an empty list, never as null.
                    IList<OutputVariable>? mappedOutputVariables = new List<OutputVariable>();
                    // Each CVar is converted to a CVariable and then to an OutputVariable, one for
                    // one; for example, three incoming variables give three outputs in the same
                    // order.
                    if (outputVars != null)
                    {
                        // Map output variables
                        mappedOutputVariables = outputVars
                            .Select(v => CVariableMapper.MapCVarToCVariable(v).ToOutputVariable()).ToList();
                    }

                    await workCoordinator.FinishJobInstancePostTask(
                        jobInstanceId,
                        botId,
                        mappedOutputVariables);

                    // Ready bot for work, if possible
                    var validTarget = await workCoordinator.IsBotValidTargetForAssignment(botId);
                    // Assignment here is not tied to the job instance just finished;
                    // AssignBotToJobInstance is given only the bot id.
                    if (validTarget)
                    {
                        await workCoordinator.AssignBotToJobInstance(botId);
                    }
                }
            }
            catch (Exception e)
            {
                logger.LogError("Job instance post task completed encountered an error: " + e.Message + ", " +
                                e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Called by the bot after a reset. The coordinator completes the reset first, and only
        /// then is the bot checked and, if valid, given new work.
        /// </summary>
        public async Task ResetCompleted()
        {
            try
            {
                using (RestartGate.Access())
                {
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);
                    await workCoordinator.CompleteBotReset(botId);

                    // Ready bot for work, if possible
                    var validTarget = await workCoordinator.IsBotValidTargetForAssignment(botId);
                    if (validTarget)
                    {
                        await workCoordinator.AssignBotToJobInstance(botId);
                    }
                }
            }
            catch (Exception e)
            {
                logger.LogError("Reset completed encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }

        #endregion

        #region ng-hub specific events handlers

        /// <summary>
        /// The Action and Task handlers below only log. They take no RestartGate scope, resolve no
        /// bot and change no state.
        /// </summary>
        public void ActionStarted(int workItemId, string actionId)
        {
            logger.LogInformation(
                $"Action started event received for workitem {workItemId} - action {actionId}");
        }

        public void ActionCompleted(int workItemId, string actionId)
        {
            logger.LogInformation(
                $"Action completed event received for workitem {workItemId} - action {actionId}");
        }

        /// <summary>
        /// The failure text is logged at warning level on a new line after the action id.
        /// </summary>
        public void ActionFailed(int workItemId, string actionId, string errorMessage)
        {
            logger.LogWarning(
                $"Action failed event received for workitem {workItemId} - action {actionId}{Environment.NewLine}{errorMessage}");
        }

        public void TaskStarted(int workItemId, string taskId)
        {
            logger.LogInformation(
                $"Task started event received for workitem {workItemId} - task {taskId}");
        }

        public void TaskCompleted(int workItemId, string taskId)
        {
            logger.LogInformation(
                $"Task completed event received for workitem {workItemId} - task {taskId}");
        }

        /// <summary>
        /// Same as ActionFailed but for tasks; the error message goes on its own line in the
        /// warning.
        /// </summary>
        public void TaskFailed(int workItemId, string taskId, string errorMessage)
        {
            logger.LogWarning(
                $"Task failed event received for workitem {workItemId} - task {taskId}{Environment.NewLine}{errorMessage}");
        }

        /// <summary>
        /// Passes a free-form status update from the bot to the coordinator, logging the status
        /// together with the bot id and connection id.
        /// </summary>
        public async Task StatusUpdateEmitted(BotStatusUpdate statusUpdate)
        {
            try
            {
                using (RestartGate.Access())
                {
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);
                    logger.LogInformation($"Status update received from bot {botId} on connection {Context.ConnectionId}. Status: {statusUpdate.Status}");
                    await workCoordinator.HandleExternalStatusUpdate(botId, statusUpdate);
                }
            }
            catch (Exception e)
            {
                logger.LogError("Status updated emitted encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Pauses the work item through the coordinator, then writes an audit entry without a job
        /// instance id.
        /// </summary>
        public async Task WorkItemPaused(int workItemId)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Work item paused event received for work item {workItemId}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);
                    await workCoordinator.PauseWorkItemFromBotAsync(workItemId, botId);
                    await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                    {
                        AuditLogKind = AuditLogEventKind.WorkitemPause,
                        DetailOne = $"Work Item Id: {workItemId} botId: {botId}",
                        Username = Context.User!.Identity!.Name,
                    });
                }
            }
            catch (Exception e)
            {
                logger.LogError("Work item paused encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Resumes the work item through the coordinator. The item is loaded first only to put its
        /// job instance id in the audit entry.
        /// </summary>
        public async Task WorkItemResumed(int workItemId)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Work item resumed event received for work item {workItemId}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);

                    // A missing work item makes FirstAsync throw here, before the resume is
                    // attempted.
                    var workItemJobInstance = await dbContext.WorkItems.FirstAsync(x => x.Id == workItemId);
                    var jobInstanceId = workItemJobInstance.JobInstanceId;

                    await workCoordinator.ResumeWorkItemFromBotAsync(workItemId, botId);

                    await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                    {
                        AuditLogKind = AuditLogEventKind.WorkitemResume,
                        DetailOne = $"Work Item Id: {workItemId} botId: {botId} InstanceId: {jobInstanceId}",
                        Username = Context.User!.Identity!.Name,
                    });

                }
            }
            catch (Exception e)
            {
                logger.LogError("Work item resumed encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Hands the error and any records to the coordinator, then audits the error text.
        /// </summary>
        public async Task WorkItemErrored(int workItemId, string errorMessage,
            IEnumerable<CRecord>? records = null)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Work item errored event received for work item {workItemId}{Environment.NewLine}{errorMessage}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);

                    await workCoordinator.HandleWorkItemErrorAsync(workItemId, botId, errorMessage, records);
                    // The message is quoted in CSV style: it is wrapped in double quotes and each
                    // inner quote is doubled. For example, bad "x" is stored as "bad ""x""".
                    await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                    {
                        AuditLogKind = AuditLogEventKind.WorkitemError,
                        DetailOne = $"Work Item Id: {workItemId} botId: {botId}",
                        DetailTwo = '\"'+errorMessage.Replace("\"", "\"\"")+'\"',
                        Username = Context.User!.Identity!.Name,
                    });
                }
            }
            catch (Exception e)
            {
                logger.LogError("Work item errored encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Delegates the skip, with any records, to the coordinator, then audits it with the work
        /// item and bot ids.
        /// </summary>
        public async Task WorkItemSkipped(int workItemId, IEnumerable<CRecord>? records = null)
        {
            try
            {
                using (RestartGate.Access())
                {
                    logger.LogInformation(
                    $"Work item skipped event received for work item {workItemId}");
                    var botId = connectionLookupService.GetBotIdByConnectionId(Context.ConnectionId);

                    await workCoordinator.SkipWorkItemAsync(workItemId, botId, records);
                    await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                    {
                        AuditLogKind = AuditLogEventKind.WorkitemSkip,
                        DetailOne = $"Work Item Id: {workItemId} botId: {botId}",
                        Username = Context.User!.Identity!.Name,
                    });
                }
            }
            catch (Exception e)
            {
                logger.LogError("Work item skipped encountered an error: " + e.Message + ", " + e.StackTrace);
                throw;
            }
        }
        #endregion

        #region Helpers

        /// <summary>
        /// Updates the bot activity and version information using the information contained in the connection (user, machine and such)
        /// </summary>
        /// <param name="userName"></param>
        /// <param name="machineName"></param>
        /// <param name="botVersion"></param>
        /// <returns>The bot updated, null for none</returns>
        private async Task<Bot?> UpdateBotActivityAsync(
            string userName,
            string machineName,
            string botVersion,
            string addedBy,
            string? botName,
            bool ipMismatch)
        {
            // EF Core requires a transaction opened by user code to run inside the execution
            // strategy, so that a retrying strategy can replay the whole delegate.
            var executionStrategy = dbContext.Database.CreateExecutionStrategy();
            var results = await executionStrategy.ExecuteAsync(async () =>
            {
                // Database transaction start
                await using var transaction =
                    await dbContext.Database.BeginTransactionAsync(System.Data.IsolationLevel.Serializable);

                //find the record of the current bot 
                var currentBot = await dbContext.BotsWithActivity
                    .FirstOrDefaultAsync(bot => bot.MachineName == machineName && bot.UserName == userName);

                // Set only when a bot is created on this call; it decides whether the new bot is
                // synced to the license service after commit.
                bool isNewBot = false;

                //If no bot is found, check to see if a new bot can be added
                if (currentBot == null && await licenseRulesService.IsAllowedToAddBot())
                {
                    //if bot can be added, create the new bot and add it to tbe dbContext

                    currentBot = new Bot(userName, machineName, botVersion, addedBy, botName, "", BotRoleType.None);

                    // The first bot is enabled without an access request; any later bot keeps
                    // whatever the Bot constructor set.
                    if (await botService.IsFirstBot(currentBot))
                    {
                        currentBot.AccessRequested = false;
                        currentBot.Enabled = true;
                    }

                    // The new bot is only tracked here; it is written by the SaveChangesAsync call
                    // further down.
                    dbContext.Bots.Add(currentBot);

                    isNewBot = true;

                    // The state manager is told about the bot before the database save.
                    await stateManagerClient.AddBot(currentBot).UpdateStateAsync();
                }

                // Skipped when no bot exists and licensing refuses a new one. The transaction is
                // then disposed without commit and null is returned.
                if (currentBot != null)
                {
                    //if a bot is found (or created), update bot activity, version, addedBy properties

                    currentBot.UpdateBotActivity();
                    // Version and addedBy are refreshed on every connect, so existing bots take
                    // the values from the latest connection.
                    currentBot.UpdateBotVersion(botVersion);
                    currentBot.UpdateAddedBy(addedBy);

                    var botNeedsUpgrade = false;

                    try
                    {
                        // A blank version always counts as needing an upgrade. If the minimum
                        // version check throws, the error is logged and the flag stays false.
                        botNeedsUpgrade = string.IsNullOrWhiteSpace(botVersion) ||
                            !botVersionHelper.DoesBotVersionMeetMinimumVersionRequirement(botVersion);
                    }
                    catch (Exception e)
                    {
                        logger.LogError($"An error occured when checking minimum bot version. Error: {e.Message}");
                    }

                    // The upgrade flag and IpMismatch are stored so that OnConnectedAsync can
                    // decide whether to register the connection.
                    currentBot.SetNeedsUpgradeStatus(botNeedsUpgrade);

                    // Ensure IP property is set, so that session can be validated.
                    currentBot.IpMismatch = ipMismatch;

                    //commit changes to database
                    await dbContext.SaveChangesAsync();
                    // The commit happens before the cloud sync, so the local bot is stored
                    // whatever the license service answers.
                    transaction.Commit();

                    // Runs only for a new bot. Without a key the sync is skipped with a warning;
                    // with a key, a non-OK status is only logged.
                    if (isNewBot && licenseApiKeyProvider.IsSet())
                    {
                        // Sync bot add to cloud
                        string licenseAPIKey = licenseApiKeyProvider.GetAPIKey();
                        // Domain is the server process's user domain, not a value reported by the
                        // bot.
                        BotRoleData botRoleData = new BotRoleData
                        {
                            BotId = currentBot.Id,
                            Name = currentBot.Name,
                            MachineName = currentBot.MachineName,
                            Domain = Environment.UserDomainName,
                            Username = currentBot.UserName,
                        };
                        // The key comes from licenseApiKeyProvider on each sync and is sent along
                        // with the bot data.
                        var operationResult = await licenseServiceClient.AddBot(licenseAPIKey, botRoleData);
                        if (operationResult != HttpStatusCode.OK)
                        {
                            logger.LogWarning($"Failed to sync new bot '{currentBot.Id}' to cloud. Status code: {operationResult}");
                        }
                    }
                    else if (isNewBot)
                    {
                        // License API Key unavailable, bot will be set to unlinked until key is available and sync occurs.
                        logger.LogWarning("License API key is not set. Skipping cloud bot add sync.");
                    }
                }

                // The delegate's result becomes the method's result; it is null in the refused
                // case.
                return currentBot;
            });

            // Return the current bot
            return results;
        }

        /// <summary>
        /// Extracts the bot username from the current hub context
        /// </summary>
        /// <returns></returns>
        private string CurrentConnectionUserName() => Context.User!.Identity!.Name!;

        /// <summary>
        /// Extracts the bot machine name from the current hub context
        /// </summary>
        /// <returns></returns>
        private async Task<(bool MachineNameVerified, string MachineName)> CurrentConnectionMachineName()
        {
            // The bot's identifying data comes from the HTTP request behind the connection; a null
            // context is not checked for.
            HttpContext context = Context.GetHttpContext()!;

            // Get remote IP address
            IPAddress remoteIpAddress = context.Connection.RemoteIpAddress;

            // Get Machine Name, for now it's a header
            string machineName = context.Request.Headers["Cytemex-FoxCentral-MachineName"].ToString();

            // Passing the remote IP lets botHelper confirm the claimed machine name; a missing
            // header is not rejected here.
            bool machineNameVerified = await botHelper.ValidateConnectionMachineName(machineName, remoteIpAddress);

            return (machineNameVerified, machineName);
        }

        /// <summary>
        /// Extracts the bot version from the current hub context
        /// </summary>
        /// <returns></returns>
        private string CurrentConnectionBotVersion()
        {
            // The version is taken as sent; UpdateBotActivityAsync decides whether it is blank or
            // too low.
            HttpContext context = Context.GetHttpContext()!;

            // Get Bot Version, for now it is a header
            return context.Request.Headers["Cytemex-FoxCentral-BotVersion"].ToString();
        }

        /// <summary>
        /// Extracts the name of the FoxCentralUser that added this bot to RPA Central, or the username if a user can't be resolved
        /// </summary>
        /// <returns></returns>
        private string CurrentConnectionAddedByName()
        {
            // Returns a display name using fallbacks. With no user record it returns the username.
            // With both names stored it returns them. Otherwise it fills only the blank parts from
            // Active Directory and saves any change.
            string username = CurrentConnectionUserName();
            // Synchronous query and save calls are used here, unlike the async calls elsewhere in
            // the hub.
            var user = dbContext
                .FoxCentralUsers
                .FirstOrDefault(new UserHasUsernameSpecification(username));

            if (user == null)
            {
                return username;
            }

            if (!string.IsNullOrWhiteSpace(user.FirstName) && !string.IsNullOrWhiteSpace(user.LastName))
            {
                return $"{user.FirstName} {user.LastName}";
            }

            // Active Directory is consulted only when a stored name part is blank.
            var (firstName, lastName) = activeDirectoryContextHelper.GetUserFullName(username);

            bool updatedInfo = false;
            // A stored value is never overwritten; for example, with FirstName "X" and LastName
            // blank, an Active Directory reply of ("Y", "Z") sets only LastName to "Z" and gives
            // "X Z".
            if (string.IsNullOrWhiteSpace(user.FirstName) && !string.IsNullOrWhiteSpace(firstName))
            {
                user.FirstName = firstName;
                updatedInfo = true;
            }
            if (string.IsNullOrWhiteSpace(user.LastName) && !string.IsNullOrWhiteSpace(lastName))
            {
                user.LastName = lastName;
                updatedInfo = true;
            }
            if (updatedInfo)
            {
                // Saved only when at least one part was filled, so repeated connects do not write
                // unchanged users.
                dbContext.SaveChanges();
            }

            // If Active Directory also gives nothing, a blank part stays, so the result can carry
            // a leading or trailing space.
            return $"{user.FirstName} {user.LastName}";
        }

        /// <summary>
        /// Extracts the bot name from the current hub context
        /// </summary>
        /// <returns></returns>
        private async Task<string?> CurrentConnectionBotName()
        {
            // A bot name is accepted only when botService validates it; anything else yields null.
            HttpContext context = Context.GetHttpContext()!;

            // Get Bot Name, for now it is a header
            string botName = context.Request.Headers["Cytemex-FoxCentral-BotName"].ToString();

            // An ArgumentNullException from validation is swallowed and treated like an invalid
            // name, while other exceptions propagate to OnConnectedAsync.
            try
            {
                // Validate bot name
                bool validName = await botService.ValidateBotName(botName);
                if (validName)
                {
                    // Only a validated name is returned; a new bot created with a null name is
                    // handled by the Bot constructor.
                    return botName;
                }
            }
            catch (ArgumentNullException)
            {
            }

            // No valid bot name
            return null;
        }
        #endregion

    }
}
