/*
 * Coordinates job instances, their work items and the bots that run them across three places: the
 * database through FoxCentralContext, an in-memory IWorkTracker, and bot connections through
 * IBotConnectionLookupService. Jobs start through StartJob. A dataset job is only saved and is
 * queued later by QueueDatasetInstancesAsync; any other job has its work items built and is
 * enqueued at once, and the tracker then holds the queue. Bots are put on instances and then
 * stepped through pre task, work items and post task by NextBotTaskStateSwitch. Bots report
 * finish, pause, resume, skip and error back, and each report is stored as a new event row rather
 * than an overwrite. Many operations take the JobInstanceGuard for the instance first, and the
 * NoLock variants exist for calls made while it is already held.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications.Bots;
using FoxCentral.Domain.Specifications.Job;
using FoxCentral.Domain.Specifications.JobInstance;
using FoxCentral.Domain.Specifications.ResultData;
using FoxCentral.Domain.Specifications.Schedule;
using FoxCentral.Domain.Specifications.WorkItem;
using FoxCentral.Domain.Specifications.WorkItemDto;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Extensions;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Integration.Models;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Projections;
using FoxCentral.Web.Services;
using FoxCentral.Web.SignalR;
using FoxCentral.Web.StateManagement;
using Microsoft.EntityFrameworkCore;
using System.Collections;
using System.Collections.Concurrent;
using System.Text;


namespace FoxCentral.Web.Coordinators
{
    public class WorkCoordinator : IWorkCoordinator
    {
        /// <summary>
        /// Threshold for choosing a message format. A bot whose Version parses to a value strictly
        /// greater than this gets the Ids event variants, which carry only ids. A bot at exactly
        /// this version, below it, or with a version string that fails to parse gets the variants
        /// that carry the botflow JSON content.
        /// </summary>
        private const string BotSendIdsVersion = "17.6.2";

        /// <summary>
        /// One context shared by every method in the class. SaveChangesAsync writes every change
        /// pending on it, not just the rows the calling method added.
        /// </summary>
        private readonly FoxCentralContext dbContext;
        private readonly IWorkHelper workHelper;
        private readonly IJobHelper jobHelper;
        private readonly IBotConnectionLookupService connectionService;
        /// <summary>
        /// Used only to call AddActiveJobInstance().UpdateStateAsync(), once each time an instance
        /// is actually queued with work items.
        /// </summary>
        private readonly IStateManagerClient stateTracker;
        private readonly IJobDataCoordinator jobDataCoordinator;
        private readonly IEncryptedFileService encryptedFileService;
        /// <summary>
        /// In-memory view of queued instances, assigned bots, bot statuses and queued work items.
        /// The database keeps the event history, and most operations here update both.
        /// </summary>
        private readonly IWorkTracker workTracker;
        private readonly IBotflowContentHelper botflowContentHelper;
        private readonly INwcResponseService nwcResponseService;
        private readonly ILogger logger;
        private readonly IBotflowService botflowService;
        private readonly IJobBotflowHelper jobBotflowHelper;
        private readonly IDatasetHelper datasetHelper;

        public WorkCoordinator(FoxCentralContext dbContext,
            IWorkHelper workHelper,
            IJobHelper jobHelper,
            IBotConnectionLookupService connectionService,
            IWorkTracker workTracker,
            IStateManagerClient stateTracker,
            IJobDataCoordinator jobDataCoordinator,
            IEncryptedFileService encryptedFileService,
            IBotflowContentHelper botflowContentHelper,
            INwcResponseService nwcResponseService,
            IBotflowService botflowService,
            IJobBotflowHelper jobBotflowHelper,
            IDatasetHelper datasetHelper,
            ILoggerFactory loggerFactory)
        {
            this.dbContext = dbContext;
            this.workHelper = workHelper;
            this.jobHelper = jobHelper;
            this.connectionService = connectionService;
            this.stateTracker = stateTracker;
            this.workTracker = workTracker;
            this.jobDataCoordinator = jobDataCoordinator;
            this.encryptedFileService = encryptedFileService;
            this.botflowContentHelper = botflowContentHelper;
            this.nwcResponseService = nwcResponseService;
            logger = loggerFactory.CreateLogger<WorkCoordinator>();
            this.botflowService = botflowService;
            this.jobBotflowHelper = jobBotflowHelper;
            this.datasetHelper = datasetHelper;
        }

        /// <summary>
        /// Rebuilds tracker entries from the database. An instance qualifies when it is not
        /// deleted, its latest instance event is Queued or it has no events, and at least one work
        /// item has no events or a latest event of Created or Resumed. Each such instance is
        /// enqueued with its own legal bot set and its active work items.
        /// </summary>
        public async Task PopulateWorkItemQueueAsync()
        {
            var workItemDtoIsActive = new WorkItemDtoIsActiveSpecification();

            // The latest event is found by ordering on FoxEvent.EventTime, newest first, and
            // taking the first. For example, a work item whose events are Created then Completed
            // does not count, because Completed is the latest.
            var jobInstancesWithActiveWI = await dbContext.JobInstances
                .Select(JobInstanceProjection.JobInstanceParentProjection)
                .Where(instance => instance.WorkItems.Any(workItem =>
                                !workItem.WorkEvents.Any() ||
                                workItem.WorkEvents.OrderByDescending(workEvent => workEvent.FoxEvent.EventTime).First().Status == WorkEventType.Resumed ||
                                workItem.WorkEvents.OrderByDescending(workEvent => workEvent.FoxEvent.EventTime).First().Status == WorkEventType.Created))
                .Where(jobInstance => !jobInstance.IsDeleted)
                .Where(jobInstance => !jobInstance.JobInstanceEvents.Any() ||
                                jobInstance.JobInstanceEvents.OrderByDescending(instanceEvent => instanceEvent.FoxEvent.EventTime).First().Status == JobInstanceEventType.Queued)
                .ToListAsync();

            foreach (var jobInstance in jobInstancesWithActiveWI)
            {
                // Legal bots are the bots linked directly to the job plus every bot whose
                // MachineName is in the job's machine list. The HashSet keeps a bot linked both
                // ways only once.
                var legalBotsSet = jobInstance.Job.Bots.Select(botJob => botJob.BotId).ToHashSet();

                var validMachineNames = jobInstance.Job.BotMachineNames.ToList();

                // One extra query per instance, to resolve machine names to bot ids.
                var validBots = await dbContext.Bots.Where(bot => validMachineNames.Contains(bot.MachineName)).Select(bot => bot.Id).ToListAsync();

                validBots.ForEach(botId => legalBotsSet.Add(botId));

                // The active specification runs in memory on the projected items. Sorting by
                // ascending DatasetRowId queues dataset rows in row order.
                var workItemIds = jobInstance.WorkItems.Where(workItemDtoIsActive)
                                                  .OrderBy(workItem => workItem.DatasetRowId)
                                                  .Select(workItem => workItem.Id);

                // The second argument is true when more than one id is queued: 3 active items give
                // true, 1 gives false. workItemIds is a deferred in-memory sequence, so Count()
                // and the builder each enumerate it.
                var queuedJobInstance = workHelper.BuildAndEnqueueJobInstance(jobInstance.Id, workItemIds.Count() > 1, workItemIds, legalBotsSet, jobInstance.InputVariables, jobInstance.JobId);
                // Without this call the instance would not exist in the tracker, and no bot could
                // be assigned to it.
                workTracker.TrackJobInstance(queuedJobInstance);
            }
        }

        /// <summary>
        /// Rebuilds tracker entries for instances whose latest event is Paused. The Any() check
        /// excludes instances that have no events, unlike the active rebuild above.
        /// </summary>
        public async Task PopulatePausedJobInstanceWorkItemsQueueAsync()
        {
            var pausedWorkItemSpec = new WorkItemDtoHasStatusSpecification(WorkEventType.Paused);
            var jobInstancesWithPausedWorkItems = await dbContext.JobInstances
                .Select(JobInstanceProjection.PausedJobInstanceParentProjection)
                .Where(jobInstance => jobInstance.JobInstanceEvents.Any() &&
                                jobInstance.JobInstanceEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).FirstOrDefault().Status == JobInstanceEventType.Paused &&
                                !jobInstance.IsDeleted)
                .ToListAsync();

            foreach (var jobInstance in jobInstancesWithPausedWorkItems)
            {
                var legalBotsSet = jobInstance.Job.Bots.Select(botJob => botJob.BotId).ToHashSet();

                var validMachineNames = jobInstance.Job.BotMachineNames.ToList();

                var validBots = await dbContext.Bots.Where(bot => validMachineNames.Contains(bot.MachineName)).Select(bot => bot.Id).ToListAsync();

                validBots.ForEach(botId => legalBotsSet.Add(botId));

                // Requeues work items that never got an event, plus those whose status
                // specification matches Paused. Items already completed or failed are left out.
                var workItems = jobInstance.WorkItems.Where(workItem => !workItem.WorkEvents.Any() || pausedWorkItemSpec.IsSatisfiedBy(workItem))
                                                     .OrderBy(workItem => workItem.DatasetRowId)
                                                     .Select(workItem => workItem.Id);

                var queuedJobInstance = workHelper.BuildAndEnqueueJobInstance(jobInstance.Id, workItems.Count() > 1, workItems, legalBotsSet, jobInstance.InputVariables, jobInstance.JobId);
                workTracker.TrackJobInstance(queuedJobInstance);
                // The tracker entry is paused right after tracking, so its state matches the
                // Paused event in the database.
                workTracker.PauseJobInstance(queuedJobInstance.JobInstanceId);
            }
        }

        /// <summary>
        /// When a bot reconnects, rebuilds its tracker assignment from its most recent bot event
        /// that is neither Idle nor AccessRequested. Nothing happens if the tracker already has the
        /// bot assigned, if the bot is disabled or needs a reset, or if no such event exists. Every
        /// exception, including the one thrown for a null argument, is caught and logged, so the
        /// caller gets no error.
        /// </summary>
        public async Task ReconcileBotStateOnReconnect(Bot reconnectedBot)
        {
            try
            {
                if (reconnectedBot == null)
                {
                    throw new ArgumentNullException(nameof(reconnectedBot));
                }

                if (workTracker.BotIsAssigned(reconnectedBot.Id))
                {
                    logger.LogInformation($"Reconnection event from bot {reconnectedBot.MachineName}-{reconnectedBot.UserName} detected");

                    return;
                }

                logger.LogInformation($"Checking previous state for bot {reconnectedBot.MachineName}-{reconnectedBot.UserName}");

                if (!IsBotValidTargetForWork(reconnectedBot))
                {
                    logger.LogInformation($"No reconciliation needed Bot {reconnectedBot.MachineName}-{reconnectedBot.UserName}: not currently a valid target for work");

                    return;
                }

                // FirstOrDefaultAsync with a predicate after OrderByDescending returns the newest
                // event that matches the bot id and the status filter.
                var mostRecentBotEvent = await dbContext.BotEvents.Select(BotEventDtoProjection.BotEvent)
                                                    .OrderByDescending(botEventDto => botEventDto.FoxEvent.EventTime)
                                                    .FirstOrDefaultAsync(botEventDto => botEventDto.BotId == reconnectedBot.Id &&
                                                        botEventDto.Status != BotEventType.Idle &&
                                                        botEventDto.Status != BotEventType.AccessRequested);

                if (mostRecentBotEvent == null)
                {
                    logger.LogInformation($"No reconciliation needed Bot {reconnectedBot.MachineName}-{reconnectedBot.UserName}: no previous state to reconcile");
                    return;
                }

                // The guard is taken on the instance of that event and held until the method ends.
                // It therefore covers the reconcile and assignment calls below, which take no
                // guard of their own.
                using var _ = JobInstanceGuard.AcquireLock(mostRecentBotEvent.JobInstanceId);
                logger.LogInformation($"Most recent event for {reconnectedBot.MachineName}-{reconnectedBot.UserName}: {mostRecentBotEvent.Status}");

                // Paused, Resumed and Stopped go through work-event reconciliation. PreStart and
                // PostStart put the bot back on the instance with the matching Started status. Any
                // other status falls through with no change.
                switch (mostRecentBotEvent.Status)
                {
                    case BotEventType.Paused:
                    case BotEventType.Resumed:
                    case BotEventType.Stopped:
                        logger.LogInformation($"Most recent event for {reconnectedBot.MachineName}-{reconnectedBot.UserName}: {mostRecentBotEvent.Status}");

                        await TryReconcileBotWorkState(reconnectedBot, mostRecentBotEvent);
                        break;
                    case BotEventType.PreStart:
                        // The tracker must know the instance before a bot can be assigned to it,
                        // so an entry is created first when it is missing.
                        await EnsureJobInstanceIsTracked(mostRecentBotEvent.JobInstanceId);

                        workTracker.AssignBotToJobInstance(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId);
                        workTracker.TryUpdateBotStatus(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId, JobInstanceBotStatus.PreTaskStarted);
                        break;
                    case BotEventType.PostStart:
                        await EnsureJobInstanceIsTracked(mostRecentBotEvent.JobInstanceId);

                        workTracker.AssignBotToJobInstance(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId);
                        workTracker.TryUpdateBotStatus(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId, JobInstanceBotStatus.PostTaskStarted);
                        break;
                }


            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, ReconcileBotStateOnReconnect, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Loads every configured schedule with the job data that starting needs: bots, machines,
        /// botflow file content, dataset columns and dataset file. jobHelper picks the jobs due
        /// since lastRunTime, and only jobs with a published botflow are kept. Each is started with
        /// originator Scheduler. StartJob catches its own failures and returns -1, so one bad job
        /// does not stop the loop. An exception from the query or from jobHelper ends this pass and
        /// is only logged.
        /// </summary>
        public async Task InstanceActivePendingJobs(DateTimeOffset lastRunTime)
        {
            try
            {
                // GetLegalBotsForJob reads Bots.Bot and BotMachines, and the run-data call gets
                // the whole job. Dropping one of these includes would leave that navigation
                // unloaded when those calls read it.
                var schedulesToBeRun = await dbContext.Schedules.Include(schedule => schedule.Job)
                                                                    .ThenInclude(job => job.Bots)
                                                                    .ThenInclude(bot => bot.Bot)
                                                                .Include(schedule => schedule.Job)
                                                                    .ThenInclude(job => job.BotMachines)
                                                                .Include(schedule => schedule.Job)
                                                                    .ThenInclude(job => job.Project)
                                                                    .ThenInclude(p => p.File)
                                                                    .ThenInclude(f => f.Content)
                                                                .Include(schedule => schedule.Job)
                                                                    .ThenInclude(j => j.Data)
                                                                    .ThenInclude(d => d.ColumnOptions)
                                                                .Include(schedule => schedule.Job)
                                                                    .ThenInclude(j => j.Data)
                                                                    .ThenInclude(x => x.DataFile)
                                                                    .ThenInclude(x => x.Content)
                                                                .Where(new ScheduleIsConfiguredSpecification())
                                                                .ToListAsync();

                var jobsToBeScheduled = jobHelper.GetJobsToInstance(schedulesToBeRun, lastRunTime)
                                                 .Where(new JobHasPublishedBotflowSpecification(true));

                foreach (var job in jobsToBeScheduled)
                {
                    await StartJob(job, originator: "Scheduler");
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, InstanceActivePendingJobs, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// Starts a job with no input variables. A botId above zero limits the instance to that one
        /// bot; the default of -1 uses the job's own bots and machines. Returns the new instance
        /// id, or -1 on failure. An unknown jobId reaches StartJob as null, and StartJob's catch
        /// then returns -1.
        /// </summary>
        public async Task<int> CreateAndInstanceJob(int jobId, string originator, int botId = -1)
        {
            try
            {
                var jobWithBotsAndDataRowsAndBotflowContent = await dbContext.Jobs
                                                                              .IncludeBots()
                                                                              .IncludeDataRows()
                                                                              .Include(x => x.Project).ThenInclude(x => x.File).ThenInclude(x => x.Content)
                                                                              .Include(job => job.BotMachines)
                                                                              .SingleOrDefaultAsync(new JobHasIdSpecification(jobId));

                var jobInstanceId = await StartJob(jobWithBotsAndDataRowsAndBotflowContent, originator: originator, botId: botId);

                return jobInstanceId;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, CreateAndInstanceJob, Error -> " + ex.Message);
                return -1;
            }
        }

        /// <summary>
        /// Starts a job with caller-supplied arguments, a callback URI and a correlation id. Each
        /// argument key must match an input variable defined in the job's botflow file. The values
        /// are written into those variables, and the full list, including variables the caller left
        /// out, becomes the instance input. An unknown key throws, the catch turns that into -1,
        /// and no instance is created.
        /// </summary>
        public async Task<int> CreateAndInstanceJob(int jobId, Dictionary<string, object> inputArguments, string callbackUri, string correlationId, string originator)
        {
            try
            {
                var job = await dbContext.Jobs
                                         .IncludeBots()
                                         .IncludeDataRows()
                                         .Include(x => x.Project).ThenInclude(x => x.File).ThenInclude(x => x.Content)
                                         .Include(job => job.BotMachines)
                                         .SingleOrDefaultAsync(job => job.Id == jobId);
                // When inputArguments is null, the botflow's variables are not read, and the
                // instance starts with an empty input list.
                var inputVariables = new List<InputVariable>();

                if (inputArguments != null)
                {
                    var fileContent = encryptedFileService.GetFileContentAsJson(job.Project.File);
                    // Keys are the variable names. If the botflow held two variables with the same
                    // name, ToDictionary would throw, and the method would return -1.
                    var cVariablesDict = botflowContentHelper.GetInputVariableList(fileContent).ToDictionary(cVariable => cVariable.Name, CVariableMapper.MapCVarToCVariable);

                    foreach (var arg in inputArguments)
                    {
                        if (!cVariablesDict.ContainsKey(arg.Key))
                        {
                            throw new InvalidOperationException($"An error occurred attempting to run job {job.Name}. An input " +
                                                                    $"variable was received that does not correspond to any of the input " +
                                                                    $"variables stored in the job's botflow: {arg.Key}");
                        }

                        var argument = cVariablesDict[arg.Key];
                        // SetJsonValue changes the mapped object held in the dictionary, so the
                        // Select below sees the new value. For example, the argument {"Count": 5}
                        // sets the botflow variable Count.
                        argument.SetJsonValue(arg.Value);
                    }

                    inputVariables = cVariablesDict.Select(x => x.Value.ToInputVariable()).ToList();
                }

                // botId -1 means the legal set comes from the job's linked bots and machines.
                var jobInstanceId = await StartJob(job, inputVariables, callbackUri, correlationId, originator, botId: -1);

                return jobInstanceId;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, CreateAndInstanceJob, Error -> " + ex.Message);
                return -1;
            }
        }

        /// <summary>
        /// Unlike the other two overloads, this one has no catch of its own. A database error from
        /// the query reaches the caller, while failures inside StartJob still come back as -1.
        /// </summary>
        public async Task<int> CreateAndInstanceJob(int jobId, IEnumerable<InputVariable> inputVariables, string originator, int botId = -1)
        {
            var job = await dbContext.Jobs.IncludeBots()
                                          .IncludeDataRows()
                                          .Include(x => x.Project).ThenInclude(x => x.File).ThenInclude(x => x.Content)
                                          .Include(job => job.BotMachines)
                                          .SingleOrDefaultAsync(job => job.Id == jobId);

            var jobInstanceId = await StartJob(job, inputVariables, null, null, originator, botId);

            return jobInstanceId;
        }

        /// <summary>
        /// Ends a paused instance. It returns quietly if the instance is already Completed or
        /// Terminated; any other status that is not Paused throws, and the throw is logged only.
        /// Each active bot is sent cancel and gets a Cancelled bot event. A bot holding a work item
        /// also gets a Terminated work event and a count increment. Then the remaining queued items
        /// are counted, the tracker cancels the instance, a Stoped event is stored and the finish
        /// report is sent.
        /// </summary>
        public async Task TerminateJobInstanceAsync(int jobInstanceId)
        {
            try
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);
                if (jobInstanceStatus == QueuedJobInstanceStatus.Completed || jobInstanceStatus == QueuedJobInstanceStatus.Terminated)
                {
                    return;
                }

                if (jobInstanceStatus != QueuedJobInstanceStatus.Paused)
                {
                    logger.LogWarning($"Attempted to finish job instance {jobInstanceId} early when it was not paused.");

                    throw new InvalidOperationException("Instance is not in a terminatable status.");
                }

                // Reads the tracker's bots for this instance, each with the work item it holds, if
                // any.
                var activeBots = workTracker.GetActiveBots(jobInstanceId);

                foreach (var botData in activeBots)
                {
                    var pausedBot = await dbContext.BotsWithBotEvents.SingleOrDefaultAsync(b => b.Id == botData.BotId);
                    connectionService.SendCancelEvent(pausedBot.UserName, pausedBot.MachineName);
                    await UpdateBotStatus(pausedBot.Id, jobInstanceId, BotEventType.Cancelled);

                    if (botData.WorkItemId.HasValue)
                    {
                        await UpdateWorkItemStatus(botData.WorkItemId.GetValueOrDefault(), pausedBot.Id, WorkEventType.Terminated);

                        // Reads the latest work event, which the line above has just written as
                        // Terminated, so this normally increments TerminatedCount.
                        await IncrementWorkItemFailedOrTerminatedCount(jobInstanceId, botData.WorkItemId.Value);
                    }
                }

                // Must run while the tracker entry still exists, because it counts that entry's
                // QueuedWorkItems. For a dataset instance with 4 items still queued, it adds 4 to
                // TerminatedCount.
                await SetTerminatedCountWhenTerminatingInstance(jobInstanceId);

                workTracker.CancelJobInstance(jobInstanceId);

                await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Stoped);

                await nwcResponseService.BuildAndSendInitialInstanceFinishReport(jobInstanceId);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, TerminateJobInstanceAsync, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Lets a paused instance end without running its remaining work. Active bots are sent
        /// continue, their work items are marked Skipped, and their bot events are ExitStandby. The
        /// tracker then stops the instance, and idle bots are moved on. The status the tracker
        /// returns decides what is stored: Completed, Stoped, or only a warning. This method has no
        /// try/catch, so exceptions reach the caller.
        /// </summary>
        public async Task FinishJobInstanceEarlyAsync(int jobInstanceId)
        {
            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            QueuedJobInstance? jobInstance = null;
            // When the instance is not paused, jobInstance stays null, so the final else logs a
            // warning with an empty status.
            if (workTracker.GetJobInstanceStatus(jobInstanceId) != QueuedJobInstanceStatus.Paused)
            {
                logger.LogWarning($"Attempted to finish job instance {jobInstanceId} early when it was not paused.");
            }
            else
            {
                await ResumeBotActivity(jobInstanceId, WorkEventType.Skipped, BotEventType.ExitStandby);

                // Returns the tracker entry, or null. Its Status after stopping chooses the event
                // written below.
                jobInstance = workTracker.StopJobInstance(jobInstanceId);

                if (jobInstance != null)
                {
                    // Uses the entry's own status, so bots with no work item get the post task
                    // when the status is Stopped or Completed, and nothing otherwise.
                    await ContinueIdleBots(jobInstance);
                }
            }

            if (jobInstance?.Status == QueuedJobInstanceStatus.Completed)
            {
                await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Completed);
                await nwcResponseService.BuildAndSendInitialInstanceFinishReport(jobInstanceId);
            }
            else if (jobInstance?.Status == QueuedJobInstanceStatus.Stopped)
            {
                await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Stoped);
                await nwcResponseService.BuildAndSendInitialInstanceFinishReport(jobInstanceId);
            }
            else
            {
                logger.LogWarning($"Attempted to finish job instance {jobInstanceId} early, but found an internal status of {jobInstance?.Status}");
            }
        }

        /// <summary>
        /// Resumes a paused instance. Active bots are sent continue, with Resumed bot and work
        /// events. The tracker then continues the instance, and idle bots get their next step. A
        /// Queued instance event is stored. If the tracker reports Completed because nothing is
        /// left to run, a Completed event follows and the finish report goes out. A non-paused
        /// instance throws inside the try, and that throw is only logged.
        /// </summary>
        public async Task ContinueJobInstanceAsync(int jobInstanceId)
        {
            try
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);
                if (jobInstanceStatus == QueuedJobInstanceStatus.Paused)
                {
                    await ResumeBotActivity(jobInstanceId, WorkEventType.Resumed, BotEventType.Resumed);

                    // This has to come before ContinueIdleBots. That method reads the tracker
                    // status, and NextBotTaskStateSwitch sends nothing while the status is still
                    // Paused.
                    var newStatus = workTracker.ContinueJobInstance(jobInstanceId);

                    await ContinueIdleBots(jobInstanceId);

                    // Queued is written even when Completed follows right after, so the event
                    // history shows the resume before the finish.
                    await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Queued);

                    if (newStatus == QueuedJobInstanceStatus.Completed)
                    {
                        await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Completed);
                        await nwcResponseService.BuildAndSendInitialInstanceFinishReport(jobInstanceId);
                    }
                }
                else
                {
                    logger.LogWarning($"Attempted to continue instance {jobInstanceId} when it was not paused");

                    throw new InvalidOperationException("Instance is not in a resumable status.");
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, ContinueJobInstanceAsync, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Pauses an instance unless its tracker status is Terminated, Stopped or Paused. In those
        /// cases it throws InvalidOperationException to the caller, because there is no catch. The
        /// tracker is paused before any bot is messaged. Each active bot is then sent pause and
        /// gets Paused bot and work events, and finally the instance gets a Paused event.
        /// </summary>
        public async Task PauseJobInstanceAsync(int jobInstanceId)
        {
            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);
            if (jobInstanceStatus != QueuedJobInstanceStatus.Terminated &&
                jobInstanceStatus != QueuedJobInstanceStatus.Stopped &&
                jobInstanceStatus != QueuedJobInstanceStatus.Paused)
            {
                workTracker.PauseJobInstance(jobInstanceId);

                // ToList takes a snapshot of the active bots before the awaits in the loop.
                var activeBots = workTracker.GetActiveBots(jobInstanceId).ToList();
                foreach (var botData in activeBots)
                {
                    var bot = await dbContext.BotsWithBotEvents.SingleOrDefaultAsync(b => b.Id == botData.BotId);
                    connectionService.SendPauseEvent(bot.UserName, bot.MachineName);
                    await UpdateBotStatus(bot.Id, jobInstanceId, BotEventType.Paused);

                    if (botData.WorkItemId.HasValue)
                    {
                        await UpdateWorkItemStatus(botData.WorkItemId.GetValueOrDefault(), bot.Id, WorkEventType.Paused);
                    }
                }

                await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Paused);
            }
            else
            {
                logger.LogWarning($"Attempted to pauseinstance {jobInstanceId} but the instance currently has an internal status of {jobInstanceStatus}.");
                throw new InvalidOperationException("Instance is not in a pauseable status.");
            }
        }

        /// <summary>
        /// Stores the outcome a bot reports for a work item, under the instance guard.
        /// FinishWorkItem updates the tracker and builds the WorkEvent with new ResultData. If a
        /// ResultData row already exists for the item, as for a retried item, and records were
        /// sent, the records are appended to that row, and the event points to it instead of a new
        /// one. If FinishWorkItem failed and returned null, nothing is saved.
        /// </summary>
        public async Task FinishWorkItemAsync(int botId, int workItemId, int jobInstanceId, WorkEventType status, string message, IEnumerable<CRecord>? records = null)
        {
            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            var newWorkEvent = FinishWorkItem(botId, workItemId, jobInstanceId, status, message, records);

            if (newWorkEvent != null)
            {
                var resultData = await GetResultDataAsync(workItemId);
                if (resultData != null && newWorkEvent.ResultData != null && records != null)
                {
                    resultData.AddCRecords(records);
                    dbContext.ResultData.Update(resultData);
                    newWorkEvent.ResultData = resultData;
                }

                dbContext.WorkEvents.Add(newWorkEvent);
                await dbContext.SaveChangesAsync();
            }
        }

        /// <summary>
        /// True only when the bot exists, the tracker has it unassigned, and it is enabled with no
        /// reset pending. An unknown id makes FirstAsync throw, and the catch turns that into
        /// false.
        /// </summary>
        public async Task<bool> IsBotValidTargetForAssignment(int botId)
        {
            try
            {
                var bot = await dbContext.Bots.FirstAsync(bot => bot.Id == botId);
                var botAssigned = workTracker.BotIsAssigned(botId);

                return !botAssigned && IsBotValidTargetForWork(bot);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, IsBotValidTargetForAssignment, Error -> " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// After a bot reports its pre task done, marks it PreTaskCompleted in the tracker and
        /// hands it the next step for the instance's current status. The bot row is read before the
        /// guard is taken.
        /// </summary>
        public async Task FinishJobInstancePreTask(int jobInstanceId, int botId)
        {
            var bot = dbContext.BotsWithBotEvents.SingleOrDefault(b => b.Id == botId);

            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);

            workTracker.TryUpdateBotStatus(jobInstanceId, botId, JobInstanceBotStatus.PreTaskCompleted);

            await NextBotTaskStateSwitch(jobInstanceId, bot, jobInstanceStatus);
        }

        /// <summary>
        /// Only stores a BotEvent row carrying the message; nothing is sent to the bot from here.
        /// </summary>
        public async Task SendBotEvent(int jobInstanceId, int botId, BotEventType triggeringEventType, string message)
        {
            dbContext.BotEvents.Add(new BotEvent { FoxEvent = FoxEvent.Now(message), BotId = botId, BotEventType = triggeringEventType, JobInstanceId = jobInstanceId });
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Tries up to 3 times to put the bot on the next waiting instance the tracker offers. A
        /// false result from TryAssignNextJobInstanceToBot, for example because the instance became
        /// invalid, starts another attempt. A null candidate stops the loop at once. Example: two
        /// failed attempts followed by a success use all 3 tries.
        /// </summary>
        public async Task AssignBotToJobInstance(int botId)
        {
            var success = false;
            var tryCount = 0;
            while (!success && tryCount < 3)
            {
                var instance = await GetNextJobInstanceForBot(botId);

                if (instance == null)
                {
                    break;
                }

                // The guard is released at the end of each loop pass, so the next attempt can lock
                // a different instance.
                using var _ = JobInstanceGuard.AcquireLock(instance.Id);
                success = await TryAssignNextJobInstanceToBot(instance, botId);
                tryCount++;
            }
        }

        /// <summary>
        /// Same dispatch as AssignNextWorkToBotNoLock, but it takes the instance guard first. Use
        /// the NoLock version from code that already holds it.
        /// </summary>
        public async Task AssignNextWorkToBot(int jobInstanceId, int botId)
        {
            var bot = dbContext.BotsWithBotEvents.SingleOrDefault(b => b.Id == botId);

            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);

            await NextBotTaskStateSwitch(jobInstanceId, bot, jobInstanceStatus);
        }

        /// <summary>
        /// ResetRequired makes IsBotValidTargetForWork return false until CompleteBotReset clears
        /// it. A failed lookup is only logged.
        /// </summary>
        public async Task SetBotToErrorState(int botId)
        {
            try
            {
                var bot = await dbContext.Bots.FirstAsync(new BotHasIdSpecification(botId));
                bot.ResetRequired = true;

                await dbContext.SaveChangesAsync();
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, SetBotToErrorState, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// Detaches the bot from the instance the tracker has it on. The default id 0 means the bot
        /// has no instance, and nothing is done. If removing the bot leaves the instance no longer
        /// tracked, a Stoped event is stored.
        /// </summary>
        public async Task ResetBotTrackingState(int botId)
        {
            var jobInstanceId = workTracker.GetBotActiveJobInstanceId(botId);
            if (jobInstanceId != default)
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                workTracker.RemoveBotFromJobInstance(botId, jobInstanceId);

                if (!workTracker.IsJobInstanceTracked(jobInstanceId))
                {
                    await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Stoped);
                }
            }
        }

        /// <summary>
        /// Changes only the tracker's view of the bot; no database row is written.
        /// </summary>
        public void UpdateLocalBotStatus(int jobInstanceId, int botId, JobInstanceBotStatus status)
        {
            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            workTracker.TryUpdateBotStatus(jobInstanceId, botId, status);
        }

        /// <summary>
        /// Convenience overload that passes an empty output list.
        /// </summary>
        public async Task FinishJobInstancePostTask(int jobInstanceId, int botId)
        {
            logger.LogInformation($"Completing the job instance post task internally for job instance {jobInstanceId} - bot {botId}");

            await FinishJobInstancePostTask(jobInstanceId, botId, new List<OutputVariable>());
        }

        /// <summary>
        /// Unless the tracker has the instance as Terminated, marks this bot's post task as done.
        /// When that completes the whole instance, a Completed event and the output variables are
        /// stored. The finish report is then sent whatever the status, with the outputs attached.
        /// </summary>
        public async Task FinishJobInstancePostTask(int jobInstanceId, int botId, IList<OutputVariable> outputVariables)
        {
            logger.LogInformation($"Completing the job instance post task internally for job instance {jobInstanceId} - bot {botId}{Environment.NewLine} {outputVariables?.Count} output variables received");

            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            // A Terminated instance skips the post-task bookkeeping, but it still falls through to
            // the report below.
            if (workTracker.GetJobInstanceStatus(jobInstanceId) != QueuedJobInstanceStatus.Terminated)
            {
                var newJobInstanceStatus = workTracker.CompleteJobInstancePostTask(jobInstanceId, botId);

                if (newJobInstanceStatus == QueuedJobInstanceStatus.Completed)
                {
                    await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Completed);

                    await AddJobInstanceOutputAsync(jobInstanceId, outputVariables);
                }
            }

            await nwcResponseService.BuildAndSendInitialInstanceFinishReport(jobInstanceId, outputVariables);
        }

        /// <summary>
        /// Clears ResetRequired so the bot becomes a valid work target again, as long as it is
        /// enabled. A failed lookup is only logged.
        /// </summary>
        public async Task CompleteBotReset(int botId)
        {
            try
            {
                var bot = await dbContext.Bots.FirstAsync(new BotHasIdSpecification(botId));
                bot.ResetRequired = false;

                await dbContext.SaveChangesAsync();
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, CompleteBotReset, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Sets Enabled to false on the context's tracked bot and marks it as updated. For an
        /// unknown id, bot is null, and the resulting exception is logged.
        /// </summary>
        public async Task DisableBot(int botId)
        {
            try
            {
                var bot = await dbContext.Bots.FirstOrDefaultAsync(new BotHasIdSpecification(botId));
                bot.Enabled = false;
                dbContext.Update(bot);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, DisableBot, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Compares a bot's self-reported status with the tracker's view of it. Reports that are
        /// stale or that match are only logged. If the bot says Ready while the tracker expects it
        /// in the middle of a task, its work item is failed and it is removed from the instance. An
        /// instance left untracked by that is marked Completed and reported. Other mismatches only
        /// log a warning.
        /// </summary>
        public async Task HandleExternalStatusUpdate(int botId, BotStatusUpdate externalStatus)
        {
            try
            {
                if (externalStatus == null)
                {
                    throw new ArgumentNullException(nameof(externalStatus));
                }

                var internalStatus = workTracker.GetInternalBotStatus(botId);

                // A report is stale when it answers an older request than the tracker's latest
                // one. For example, if the tracker last requested at time T+5 and the bot answers
                // a request made at T, the report is ignored.
                if (internalStatus.UpdateRequest.RequestTime > externalStatus.UpdateRequest.RequestTime)
                {
                    logger.LogInformation($"Received an out-of-date status update from bot {botId}. Internal state has been " +
                                            $"modified since update was requested");

                    return;
                }

                if (internalStatus.Status == externalStatus.Status)
                {
                    logger.LogInformation($"Successfully received a status update for bot {botId}: status '{externalStatus.Status}' matches " +
                                                $"expected '{internalStatus.Status}'");

                    return;
                }

                // Only a Ready report is acted on. Every other mismatch needs manual handling and
                // is just logged.
                if (externalStatus.Status == Integration.Models.Constants.BotProcessingStatus.Ready)
                {
                    switch (internalStatus.Status)
                    {
                        case Integration.Models.Constants.BotProcessingStatus.PreTaskStarted:
                        case Integration.Models.Constants.BotProcessingStatus.WorkItemStarted:
                        case Integration.Models.Constants.BotProcessingStatus.PostTaskStarted:
                        case Integration.Models.Constants.BotProcessingStatus.PreTaskCompleted:
                            WorkEvent? newWorkEvent = null;
                            // The guard covers the tracker changes and the instance events. The
                            // work event itself is saved after the guard is released.
                            using (var _ = JobInstanceGuard.AcquireLock(internalStatus.JobInstanceId))
                            {
                                // WorkItemId 0 means the bot held no work item, for example during
                                // its pre or post task, so there is nothing to fail.
                                if (internalStatus.WorkItemId != 0)
                                {
                                    newWorkEvent = FinishWorkItem(botId, internalStatus.WorkItemId, internalStatus.JobInstanceId,
                                                            WorkEventType.Failed, $"Failing work item {internalStatus.WorkItemId}, bot {botId} should have been " +
                                                            $"working on it but is in state: {Integration.Models.Constants.BotProcessingStatus.Ready}");

                                    logger.LogWarning($"Bot {botId} was detected to be idle, when it was supposed to be in state {internalStatus.Status} and " +
                                                            $"on job instance {internalStatus.JobInstanceId} - work item {internalStatus.WorkItemId}");
                                }
                                else
                                {
                                    logger.LogWarning($"Bot {botId} was detected to be idle, when it was supposed to be in state {internalStatus.Status} and " +
                                                            $"on job instance {internalStatus.JobInstanceId}");
                                }

                                workTracker.RemoveBotFromJobInstance(botId, internalStatus.JobInstanceId);
                                if (!workTracker.IsJobInstanceTracked(internalStatus.JobInstanceId))
                                {
                                    // The instance is marked Completed even though one of its work
                                    // items has just been failed.
                                    await UpdateJobInstanceStatusAsync(internalStatus.JobInstanceId, JobInstanceEventType.Completed);
                                    await nwcResponseService.BuildAndSendInitialInstanceFinishReport(internalStatus.JobInstanceId);
                                }
                            }

                            if (newWorkEvent != null)
                            {
                                dbContext.WorkEvents.Add(newWorkEvent);
                                await dbContext.SaveChangesAsync();
                            }

                            break;
                        case Integration.Models.Constants.BotProcessingStatus.Paused:
                            logger.LogWarning($"Bot {botId} was detected to be idle, when it was supposed to be in state {internalStatus.Status}. " +
                                                    $"Manual intervention may be required to reset the bot");

                            break;
                        default:
                            logger.LogWarning($"Unrecognized status encountered: {internalStatus.Status}");

                            break;
                    }
                }
                else
                {
                    logger.LogWarning($"Bot {botId} was detected to be in state '{externalStatus.Status}', when it was expected to be in state '{internalStatus.Status}'. " +
                                            $"Manual intervention may be required to reset the bot.");
                }


            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, HandleExternalStatusUpdate, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Sets JobInstanceId on each object the caller passed and adds them all in one save. An
        /// empty list saves nothing new. A null list throws, and the exception is logged.
        /// </summary>
        private async Task AddJobInstanceOutputAsync(int jobInstanceId, IList<OutputVariable> outputVariables)
        {
            try
            {
                foreach (var outputVariable in outputVariables)
                {
                    outputVariable.JobInstanceId = jobInstanceId;
                    dbContext.OutputVariables.Add(outputVariable);
                }

                await dbContext.SaveChangesAsync();
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, AddJobInstanceOutputAsync, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Decides what a reconnected bot should do when its last bot event was Paused, Resumed or
        /// Stopped. Nothing happens if the instance's latest event is Failed. Otherwise it looks
        /// for the bot's newest work event at or after that bot event. None found, or Completed,
        /// means the bot is given its next step. Created, Resumed or Paused only reattaches the
        /// bot. Failed does nothing, and any other status is logged as inconsistent.
        /// </summary>
        private async Task TryReconcileBotWorkState(Bot reconnectedBot, BotEventDto mostRecentBotEvent)
        {
            try
            {
                var jobInstanceEvent = await dbContext.JobInstanceEvents.Select(JobInstanceEventProjection.JobInstanceEventDto)
                                                        .OrderByDescending(workEventDto => workEventDto.FoxEvent.EventTime)
                                                        .FirstOrDefaultAsync(jobInstanceEvent => jobInstanceEvent.JobInstanceId == mostRecentBotEvent.JobInstanceId);

                if (jobInstanceEvent != null && jobInstanceEvent.Status == JobInstanceEventType.Failed)
                {
                    return;
                }

                // The >= comparison also catches a work event stamped at exactly the same time as
                // the bot event.
                var newWorkEvent = await dbContext.WorkEvents.Select(WorkEventProjection.WorkEventDto)
                                                        .OrderByDescending(workEventDto => workEventDto.FoxEvent.EventTime)
                                                        .FirstOrDefaultAsync(workEvent => workEvent.BotId == reconnectedBot.Id &&
                                                                workEvent.FoxEvent.EventTime >= mostRecentBotEvent.FoxEvent.EventTime);

                // No work since the bot event: the bot is treated as past its pre task and sent
                // its next work item or post task.
                if (newWorkEvent == null)
                {
                    workTracker.AssignBotToJobInstance(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId);
                    workTracker.TryUpdateBotStatus(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId, JobInstanceBotStatus.PreTaskCompleted);

                    var status = workTracker.GetJobInstanceStatus(mostRecentBotEvent.JobInstanceId);
                    await NextBotTaskStateSwitch(mostRecentBotEvent.JobInstanceId, reconnectedBot, status);

                    return;
                }

                switch (newWorkEvent.Status)
                {
                    case WorkEventType.Completed:
                        await EnsureJobInstanceIsTracked(mostRecentBotEvent.JobInstanceId);

                        workTracker.AssignBotToJobInstance(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId);
                        workTracker.TryUpdateBotStatus(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId, JobInstanceBotStatus.PreTaskCompleted);
                        var status = workTracker.GetJobInstanceStatus(mostRecentBotEvent.JobInstanceId);
                        await NextBotTaskStateSwitch(mostRecentBotEvent.JobInstanceId, reconnectedBot, status);

                        break;
                    case WorkEventType.Created:
                    case WorkEventType.Resumed:
                    case WorkEventType.Paused:
                        // The bot is reattached as PreTaskCompleted, but nothing is sent, since it
                        // may still be working on that item.
                        await EnsureJobInstanceIsTracked(mostRecentBotEvent.JobInstanceId);

                        workTracker.AssignBotToJobInstance(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId);
                        workTracker.TryUpdateBotStatus(mostRecentBotEvent.JobInstanceId, mostRecentBotEvent.BotId, JobInstanceBotStatus.PreTaskCompleted);

                        break;
                    case WorkEventType.Failed:
                        break;
                    default:
                        logger.LogWarning($"Inconsistent bot state detected: bot {reconnectedBot.Id} has a most recent " +
                                                $"workitem {newWorkEvent.WorkItemId} with state {newWorkEvent.Status} " +
                                                $"when a continuation state (where it could still be working) was expected");
                        break;
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, TryReconcileBotWorkState, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Creates a tracker entry for an instance the tracker does not know yet, such as one named
        /// by a reconnecting bot's events. The entry starts with no queued work items and no input
        /// variables. Its parallel flag comes from the job's ParallelJob, and its legal bots come
        /// from the job's bots and machines. An instance that cannot be found leads to an exception
        /// that is only logged.
        /// </summary>
        private async Task EnsureJobInstanceIsTracked(int jobInstanceId)
        {
            try
            {
                if (workTracker.IsJobInstanceTracked(jobInstanceId))
                {
                    return;
                }

                var jobInstanceWithJobWithBots = await dbContext.JobInstances
                                                          .Include(ji => ji.Job)
                                                          .ThenInclude(job => job.BotMachines)
                                                          .Include(ji => ji.Job)
                                                          .ThenInclude(job => job.Bots)
                                                          .ThenInclude(bot => bot.Bot)
                                                          .FirstOrDefaultAsync(new JobInstanceHasIdSpecification(jobInstanceId));

                var dto = await GetLegalBotsForJob(jobInstanceWithJobWithBots.Job);
                var queuedJobInstance = workHelper.BuildAndEnqueueJobInstance(jobInstanceId, jobInstanceWithJobWithBots.Job.ParallelJob, new List<int>(),
                                                                                dto.LegalBotsSet, new List<InputVariable>(), jobInstanceWithJobWithBots.JobId);

                workTracker.TrackJobInstance(queuedJobInstance);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, EnsureJobInstanceIsTracked, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Synchronous core shared by the finish paths. It marks the item complete in the tracker,
        /// stamps the status and message onto the records, and builds the ResultData and the
        /// WorkEvent. It saves nothing: callers add and save the returned event. Any exception
        /// yields null, and callers then skip the save.
        /// </summary>
        private WorkEvent? FinishWorkItem(int botId, int workItemId, int jobInstanceId, WorkEventType status, string message, IEnumerable<CRecord>? records = null)
        {
            try
            {
                workTracker.TryCompleteWorkItem(jobInstanceId, workItemId);
                jobHelper.SetCRecordFields(records, status, message);

                var resultData = jobHelper.BuildResultData(botId, workItemId, jobInstanceId, records);
                var workEvent = jobHelper.CreateWorkEvent(botId, workItemId, status, message, resultData);

                return workEvent;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, FinishWorkItem, Error -> " + ex.Message);
                return null;
            }

        }

        /// <summary>
        /// For each active bot: sends continue, stores a bot event of botEventType and, if the bot
        /// holds a work item, a work event of workEventType. Resume passes Resumed for both;
        /// finish-early passes Skipped and ExitStandby.
        /// </summary>
        private async Task ResumeBotActivity(int jobInstanceId, WorkEventType workEventType, BotEventType botEventType)
        {
            var activeBots = workTracker.GetActiveBots(jobInstanceId);

            foreach (var botData in activeBots)
            {
                var pausedBot = await dbContext.BotsWithBotEvents.SingleOrDefaultAsync(b => b.Id == botData.BotId);
                connectionService.SendContinueEvent(pausedBot.UserName, pausedBot.MachineName);
                await UpdateBotStatus(pausedBot.Id, jobInstanceId, botEventType);

                if (botData.WorkItemId.HasValue)
                {
                    await UpdateWorkItemStatus(botData.WorkItemId.GetValueOrDefault(), pausedBot.Id, workEventType);
                }
            }
        }

        /// <summary>
        /// Central dispatch for a bot's next step on an instance, chosen by tracker status. When
        /// the status is Queued or Running, the tracker hands out the next work item, sent with a
        /// tag such as 42WI-S for item 42; with none left, the bot gets the post task. When the
        /// status is Stopped or Completed, the post task is sent straight away. Paused, Terminated
        /// and any other status send nothing, so the bot stays idle.
        /// </summary>
        private async Task NextBotTaskStateSwitch(int jobInstanceId, Bot bot, QueuedJobInstanceStatus status)
        {
            try
            {
                switch (status)
                {
                    case QueuedJobInstanceStatus.Queued:
                    case QueuedJobInstanceStatus.Running:
                        var nextWork = workTracker.TryAssignNextWorkToBot(jobInstanceId, bot.Id);

                        if (nextWork != null)
                        {
                            await SendBotWorkItem(jobInstanceId, bot, nextWork, $"{nextWork.WorkItemId}WI-S");
                        }
                        else
                        {
                            await SendJobInstancePostTaskEvent(bot, jobInstanceId, $"{jobInstanceId}Post-S");
                        }
                        break;
                    case QueuedJobInstanceStatus.Stopped:
                    case QueuedJobInstanceStatus.Completed:
                        await SendJobInstancePostTaskEvent(bot, jobInstanceId, $"{jobInstanceId}Post-S");
                        break;
                    case QueuedJobInstanceStatus.Paused:
                    case QueuedJobInstanceStatus.Terminated:
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, NextBotTaskStateSwitch, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// Sends the post task in the format chosen by bot version. The job id falls back to 0 when
        /// the instance cannot be loaded. The older format also needs the botflow JSON and the
        /// project id.
        /// </summary>
        private async Task SendJobInstancePostTaskEvent(Bot bot, int previousJobInstanceId, string statusTag)
        {
            try
            {
                var jobInstance = await GetJobInstanceByIdAsync(previousJobInstanceId);
                var jobId = jobInstance?.JobId ?? 0;

                // For example, a bot whose version is exactly BotSendIdsVersion, or whose version
                // fails to parse, takes the older branch.
                if (Version.TryParse(bot.Version, out var botVersion) && botVersion > Version.Parse(BotSendIdsVersion))
                {
                    logger.LogInformation($"Sending NEW PrePostTaskIdsEventArgs to bot {bot.Id}, version ({bot.Version})");
                    await connectionService.SendStartJobInstancePostTaskIdsEventAsync(bot.UserName, bot.MachineName, jobId, previousJobInstanceId, 0, statusTag);
                }
                else
                {
                    logger.LogInformation($"Sending OLD PrePostTaskEventArgs to bot {bot.Id}, version ({bot.Version})");
                    var botflowDto = await GetJobInstanceJsonAsync(previousJobInstanceId);
                    await connectionService.SendStartJobInstancePostTaskEventAsync(bot.UserName, bot.MachineName, jobId, botflowDto.BotflowJsonContent, previousJobInstanceId,
                                                                                    botflowDto.ProjectId, statusTag);
                }

            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, SendJobInstancePostTaskEvent, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Loads the instance's project file and returns its content as JSON together with the
        /// project id. Any failure returns null. The callers then throw inside their own try
        /// blocks, so the send is skipped and logged.
        /// </summary>
        private async Task<BotflowDto> GetJobInstanceJsonAsync(int jobInstanceId)
        {
            try
            {
                var jobInstance = await dbContext.JobInstances
                                        .Include(x => x.Job).ThenInclude(x => x.Project).ThenInclude(x => x.File).ThenInclude(x => x.Content)
                                        .FirstAsync(jobInstance => jobInstance.Id == jobInstanceId);

                var fileContent = encryptedFileService.GetFileContentAsJson(jobInstance.Job.Project.File);

                return new BotflowDto { BotflowJsonContent = fileContent, ProjectId = jobInstance.Job.Project.Id };
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, GetJobInstanceJsonAsync, Error -> " + ex.Message);
                return null;
            }

        }

        /// <summary>
        /// Status history only grows: each call appends a new event, and the current status is read
        /// elsewhere as the event with the latest time. Each call saves on its own.
        /// </summary>
        private async Task UpdateJobInstanceStatusAsync(int jobInstanceId, JobInstanceEventType eventType, string message = null)
        {
            var jobInstanceEvent = new JobInstanceEvent { JobInstanceId = jobInstanceId, Status = eventType, FoxEvent = FoxEvent.Now(message) };
            dbContext.JobInstanceEvents.Add(jobInstanceEvent);
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Stores a Stoped event with a fixed message for an instance the tracker is out of sync
        /// with. The tracker is not touched. Returns false when the instance is missing or the save
        /// fails.
        /// </summary>
        public async Task<bool> TerminateOutOfSyncJobAsync(int jobInstanceId)
        {
            try
            {
                var jobInstance = await dbContext.JobInstances.FirstOrDefaultAsync(x => x.Id == jobInstanceId);
                if (jobInstance != null)
                {
                    await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Stoped, "Terminated due to Sync error with QueuedJobInstances");
                    return true;
                }
                else
                {
                    throw new KeyNotFoundException($"JobInstance with ID {jobInstanceId} was not found.");
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "Failed to terminate JobInstance with ID {JobInstanceId}", jobInstanceId);
                return false;
            }
        }

        /// <summary>
        /// Appends a work event with no message and saves at once.
        /// </summary>
        private async Task UpdateWorkItemStatus(int workItemId, int botId, WorkEventType eventType)
        {
            var workEvent = new WorkEvent { BotId = botId, WorkItemId = workItemId, Status = eventType, FoxEvent = FoxEvent.Now(null) };
            dbContext.WorkEvents.Add(workEvent);
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Same as UpdateWorkItemStatus, but the message is kept on the FoxEvent.
        /// </summary>
        private async Task UpdateWorkItemStatusWithMessage(int workItemId, int botId, WorkEventType eventType, string message)
        {
            var workEvent = new WorkEvent { BotId = botId, WorkItemId = workItemId, Status = eventType, FoxEvent = FoxEvent.Now(message) };
            dbContext.WorkEvents.Add(workEvent);
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// The tracker chooses the next waiting instance for the bot. The database copy is then
        /// loaded with its InputVariables, which the older pre-task message needs. Returns null
        /// when either lookup finds nothing.
        /// </summary>
        private async Task<JobInstance> GetNextJobInstanceForBot(int botId)
        {
            logger.LogInformation($"Attempting to assign bot {botId} to its next available job instance");

            var jobInstance = workTracker.GetNextJobInstanceForBot(botId);

            if (jobInstance == null)
            {
                logger.LogInformation($"No waiting job instance found for bot {botId}");
                return null;
            }

            var jobInstanceFromDb = await GetJobInstanceByIdAsync(jobInstance.JobInstanceId);
            if (jobInstanceFromDb == null)
            {
                logger.LogWarning($"Unable to retrieve job instance {jobInstance.JobInstanceId} from database");
                return null;
            }

            return jobInstanceFromDb;
        }

        /// <summary>
        /// Appends a bot event tied to the instance and saves. The reconnect logic later reads
        /// these rows to rebuild state.
        /// </summary>
        private async Task UpdateBotStatus(int botId, int jobInstanceId, BotEventType eventType)
        {
            var botEvent = new BotEvent { BotId = botId, JobInstanceId = jobInstanceId, BotEventType = eventType, FoxEvent = FoxEvent.Now(null) };
            dbContext.BotEvents.Add(botEvent);
            await dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Overload for callers with no input variables, callback or correlation id.
        /// </summary>
        private async Task<int> StartJob(Job jobWithBotsAndDataRowsAndBotflowContent, string originator, int botId = -1)
        {
            var result = await StartJob(jobWithBotsAndDataRowsAndBotflowContent, new List<InputVariable>(), null, null, originator, botId);

            return result;
        }

        /// <summary>
        /// Creates a job instance and then either queues it or leaves it to be queued later. A
        /// botId above zero limits the instance to that bot, so 7 gives the set {7}. Otherwise the
        /// job's bots and machines are used. With no enabled bot, the instance is still created and
        /// then cancelled. With a dataset path, it is only saved, for QueueDatasetInstancesAsync to
        /// pick up. Returns the instance id, or -1 on error.
        /// </summary>
        private async Task<int> StartJob(Job jobWithBotsAndDataRowsAndBotflowContent, IEnumerable<InputVariable> inputVariables, string callbackUri,
                                                string correlationId, string originator, int botId = -1)
        {
            try
            {
                logger.LogInformation($"Starting job {jobWithBotsAndDataRowsAndBotflowContent.Name} with {inputVariables.Count()} input" +
                                            $"variables");

                // A job with only whitespace in DatasetFilePath counts as having no dataset.
                var hasDataSet = !string.IsNullOrWhiteSpace(jobWithBotsAndDataRowsAndBotflowContent.DatasetFilePath);

                EnabledBotSetDto enabledBotsDto;
                if (botId > 0)
                {
                    enabledBotsDto = await GetLegalBotsForJob(botId);
                }
                else
                {
                    // If GetLegalBotsForJob returns null on error, the next line throws, and the
                    // catch returns -1.
                    enabledBotsDto = await GetLegalBotsForJob(jobWithBotsAndDataRowsAndBotflowContent);
                }

                if (!enabledBotsDto.AtLeastOneBotEnabled)
                {
                    logger.LogWarning($"Job {jobWithBotsAndDataRowsAndBotflowContent.Name} was started and was immediately failed: no enabled bots");

                    // The instance gets a null legal set, since it will never run.
                    var jobInstanceWithNoBots = jobHelper.CreateJobInstance(jobWithBotsAndDataRowsAndBotflowContent, callbackUri, correlationId, inputVariables, null, hasDataSet, originator);
                    await CreateAndFailJobInstance(jobInstanceWithNoBots, JobInstanceEventType.Cancelled, "None of the assigned bots were enabled, instance canceled on creation.");

                    // Id was filled in by the save inside CreateAndFailJobInstance.
                    return jobInstanceWithNoBots.Id;
                }

                var jobInstance = jobHelper.CreateJobInstance(jobWithBotsAndDataRowsAndBotflowContent, callbackUri, correlationId, inputVariables, enabledBotsDto.LegalBotsSet, hasDataSet, originator);
                if (hasDataSet)
                {
                    dbContext.JobInstances.Add(jobInstance);
                    await dbContext.SaveChangesAsync();

                    // instance will be queued when the dataset retriever retrieves a valid dataset
                    return jobInstance.Id;
                }

                await QueueNonDatasetInstance(jobWithBotsAndDataRowsAndBotflowContent, jobInstance, enabledBotsDto);

                return jobInstance.Id;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, StartJob, Error -> " + ex.Message);
                return -1;
            }
        }

        /// <summary>
        /// Queues an instance that has no dataset. The instance and its work items are saved before
        /// BuildAndEnqueueJobInstance runs, because their database-generated ids are what gets
        /// queued. A failure up to tracking is logged and rethrown, so StartJob returns -1. A
        /// failure sending run data is only logged and leaves the instance queued.
        /// </summary>
        private async Task QueueNonDatasetInstance(Job jobWithBotsAndDataRowsAndBotflowContent, JobInstance instance, EnabledBotSetDto enabledBotsDto)
        {
            try
            {
                // there is no dataset: create a work item and enqueue, track the job instance
                // if there is nothing to do, then there is no workItem and null will be passed to the next function
                var noDataWorkItems = workHelper.BuildWorkItems(instance);
                // Reports one more active instance to the state manager before the rows are saved.
                await stateTracker.AddActiveJobInstance().UpdateStateAsync();
                dbContext.JobInstances.Add(instance);
                dbContext.WorkItems.AddRange(noDataWorkItems);

                await dbContext.SaveChangesAsync();

                // The parallel flag is fixed to false for instances without a dataset.
                var queuedJobInstance = workHelper.BuildAndEnqueueJobInstance(instance.Id, false, noDataWorkItems.Select(x => x.Id), enabledBotsDto.LegalBotsSet,
                                                                                    instance.InputVariables, instance.JobId);

                workTracker.TrackJobInstance(queuedJobInstance);

                try
                {
                    await botflowService.SendBotflowRunDataToLicenseServer(jobWithBotsAndDataRowsAndBotflowContent);
                }
                catch (Exception ex)
                {
                    logger.LogError("WorkCoordinator, QueueNonDatasetInstance, Failed to send botflow run data to RPA API. Error: " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, QueueNonDatasetInstance, Error -> " + ex.Message);
                throw;
            }

        }

        /// <summary>
        /// Builds a one-bot legal set. A missing bot, or one awaiting access or needing an upgrade,
        /// yields no enabled bots and a null set. Otherwise the set holds just this bot, and
        /// AtLeastOneBotEnabled copies its Enabled flag. A disabled bot therefore still causes the
        /// instance to be cancelled on creation.
        /// </summary>
        private async Task<EnabledBotSetDto> GetLegalBotsForJob(int botId)
        {
            var bot = await dbContext.Bots.FirstOrDefaultAsync(new BotHasIdSpecification(botId));

            if (bot == null || bot.AccessRequested || bot.NeedsUpgrade)
            {
                return new EnabledBotSetDto { AtLeastOneBotEnabled = false };
            }
            else
            {
                return new EnabledBotSetDto
                {
                    AtLeastOneBotEnabled = bot.Enabled,
                    LegalBotsSet = new HashSet<int> { bot.Id }
                };
            }
        }

        /// <summary>
        /// Combines the bots linked to the job with the bots on its machines, leaving out any bot
        /// that needs an upgrade. Disabled bots still enter the set; the flag is true when any bot
        /// from either source is enabled. Example: linked bots 1 (disabled) and 2 (enabled) with
        /// machine bot 3 (disabled) give the set {1,2,3} and true. Returns null on error.
        /// </summary>
        private async Task<EnabledBotSetDto> GetLegalBotsForJob(Job jobWithBotsAndMachineBots)
        {
            try
            {
                var legalBotsSet = new HashSet<int>();
                var atLeastOneBotEnabled = false;

                var botsNoNeedToUpgradeSpecification = new BotNeedsUpgradeSpecification(needsUpgrade: false);

                // The upgrade filter runs in memory on the loaded linked bots. The same
                // specification also filters the machine-bot query in the database below.
                var legalBots = jobHelper.ExtractBotDtos(jobWithBotsAndMachineBots.Bots.Select(botJob => botJob.Bot).Where(botsNoNeedToUpgradeSpecification));

                var botMachineNames = jobWithBotsAndMachineBots.BotMachines.Select(x => x.MachineName);

                var legalMachineBots = await dbContext.Bots.Where(new BotHasMachineNameSpecification(botMachineNames))
                                                            .Where(botsNoNeedToUpgradeSpecification)
                                                           .Select(bot => new EnabledBotDto { BotId = bot.Id, Enabled = bot.Enabled })
                                                           .ToListAsync();

                if (legalBots.Any(x => x.Enabled) || legalMachineBots.Any(x => x.Enabled))
                {
                    atLeastOneBotEnabled = true;
                }

                legalMachineBots.ForEach(bot => legalBotsSet.Add(bot.BotId));
                foreach (var legalBot in legalBots)
                {
                    legalBotsSet.Add(legalBot.BotId);
                }

                return new EnabledBotSetDto
                {
                    AtLeastOneBotEnabled = atLeastOneBotEnabled,
                    LegalBotsSet = legalBotsSet
                };
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, GetLegalBotsForJob, Error -> " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Reads the instance's current status and the active bots that hold no work item, then
        /// hands each of them its next step.
        /// </summary>
        private async Task ContinueIdleBots(int jobInstanceId)
        {
            var status = workTracker.GetJobInstanceStatus(jobInstanceId);
            var botsToAssign = workTracker.GetActiveBots(jobInstanceId).Where(botData => !botData.WorkItemId.HasValue).ToList();

            await ContinueIdleBots(botsToAssign, jobInstanceId, status);
        }

        /// <summary>
        /// Variant that takes a tracker entry, such as the one returned by StopJobInstance, and
        /// uses that entry's Status instead of reading it again.
        /// </summary>
        private async Task ContinueIdleBots(QueuedJobInstance jobInstance)
        {
            try
            {
                var botsToAssign = workTracker.GetActiveBots(jobInstance).Where(botData => !botData.WorkItemId.HasValue).ToList();
                await ContinueIdleBots(botsToAssign, jobInstance.JobInstanceId, jobInstance.Status);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, ContinueIdleBots, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Reloads each bot and dispatches it by the status it was given. An exception stops the
        /// remaining bots and is logged.
        /// </summary>
        private async Task ContinueIdleBots(List<ActiveBotDto> botsToAssign, int jobInstanceId, QueuedJobInstanceStatus status)
        {
            try
            {
                foreach (var botData in botsToAssign)
                {
                    var bot = await dbContext.BotsWithBotEvents.SingleOrDefaultAsync(b => b.Id == botData.BotId);
                    await NextBotTaskStateSwitch(jobInstanceId, bot, status);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, ContinueIdleBots, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// Saves the instance and its default work items, so the cancelled instance exists with an
        /// id. It then writes the failure event and sends the finish report. If the save fails, the
        /// error is logged and no failure event is written.
        /// </summary>
        private async Task CreateAndFailJobInstance(JobInstance jobInstance, JobInstanceEventType eventType, string failureReason)
        {
            try
            {
                dbContext.Add(jobInstance);

                var noDataWorkItems = workHelper.BuildWorkItems(jobInstance);

                dbContext.JobInstances.Add(jobInstance);
                dbContext.WorkItems.AddRange(noDataWorkItems);

                await dbContext.SaveChangesAsync();

                await FailJobInstance(jobInstance, eventType, failureReason);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, CreateAndFailJobInstance, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// Stores the given status event with the reason as its message, then sends the finish
        /// report. Used for cancellations at creation and at dataset queueing.
        /// </summary>
        private async Task FailJobInstance(JobInstance jobInstance, JobInstanceEventType eventType, string failureReason)
        {
            try
            {
                await UpdateJobInstanceStatusAsync(jobInstance.Id, eventType, failureReason);
                await nwcResponseService.BuildAndSendInitialInstanceFinishReport(jobInstance.Id);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, FailJobInstance, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// A bot can take work when it is enabled and has no reset pending. A null bot throws, and
        /// the catch turns that into false.
        /// </summary>
        private bool IsBotValidTargetForWork(Bot bot)
        {
            try
            {
                return bot.Enabled && !bot.ResetRequired;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, IsBotValidTargetForWork, Error -> " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Sends one work item to a bot. The work item is stamped with the bot id and saved, and a
        /// dataset row is read into CRecords. If the row fails validation, the item is failed with
        /// the validation message, FailedCount rises and the bot moves on. Because moving on goes
        /// back through NextBotTaskStateSwitch, invalid rows 1 and 2 followed by a valid row 3 give
        /// two failures and then a send of row 3.
        /// </summary>
        private async Task SendBotWorkItem(int jobInstanceId, Bot bot, JobInstanceWorkItemData workItemDto, string statusTag)
        {
            try
            {
                var workItem = await dbContext.WorkItems.FirstAsync(item => item.Id == workItemDto.WorkItemId);

                CRecord[]? cRecords = null;
                // Items with no dataset row are sent with null records.
                if (workItem.DataFileRowId.HasValue)
                {
                    cRecords = workItem.GetCRecords();
                }

                workItem.BotId = bot.Id;
                await dbContext.SaveChangesAsync();

                if (cRecords != null && !workHelper.ValidateWorkItemDatasetRecord(cRecords, out var message))
                {
                    await FinishWorkItemAsyncNoLock(bot.Id, workItemDto.WorkItemId, jobInstanceId, WorkEventType.Failed, message, cRecords);
                    await IncrementFailedCount(jobInstanceId);
                    // Callers reach this point while holding the instance guard, so the NoLock
                    // variants are used here.
                    await AssignNextWorkToBotNoLock(jobInstanceId, bot.Id);
                    return;
                }

                if (Version.TryParse(bot.Version, out var botVersion) && botVersion > Version.Parse(BotSendIdsVersion))
                {
                    logger.LogInformation($"Sending NEW WorkItemReceivedIdsEventArgs to bot {bot.Id}, version ({bot.Version})");

                    // The newer message needs the JobId, so the instance is loaded with its Job.
                    var jobInstance = await dbContext.JobInstances.Include(x => x.Job).FirstAsync(new JobInstanceHasIdSpecification(jobInstanceId));
                    await connectionService.SendStartWorkItemIdsEventAsync(bot.UserName, bot.MachineName, workItemDto.WorkItemId, jobInstanceId,
                            jobInstance.JobId, cRecords, statusTag);
                }
                else
                {
                    logger.LogInformation($"Sending OLD WorkItemReceivedEventArgs to bot {bot.Id}, version ({bot.Version})");

                    var botflowDto = await GetJobInstanceJsonAsync(jobInstanceId);
                    await connectionService.SendStartWorkItemEventAsync(bot.UserName, bot.MachineName, workItemDto.WorkItemId, botflowDto.BotflowJsonContent, cRecords,
                                                                            statusTag);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, SendBotWorkItem, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Checks that the tracker still has the instance in a valid state, assigns the bot in the
        /// tracker, then sends the pre task tagged with the instance id plus PreT-S. The newer
        /// format sends ids and the project id; the older one also sends the botflow JSON and the
        /// instance's input variables. Returns true after the send, and false on a failed check or
        /// any exception.
        /// </summary>
        private async Task<bool> TryAssignNextJobInstanceToBot(JobInstance jobInstance, int botId)
        {
            try
            {
                if (!workTracker.EnsureJobInstanceState(jobInstance.Id))
                {
                    logger.LogWarning($"Failed to assign bot {botId} to instance {jobInstance.Id}: job instance became an invalid target");
                    return false;
                }

                workTracker.AssignBotToJobInstance(jobInstance.Id, botId);

                var currentBot = await dbContext.Bots.FirstAsync(bot => bot.Id == botId);
                if (Version.TryParse(currentBot.Version, out var botVersion) && botVersion > Version.Parse(BotSendIdsVersion))
                {
                    logger.LogInformation($"Sending NEW PrePostTaskIdsEventArgs to bot {botId}, version ({currentBot.Version})");

                    // The Project is included because the newer message carries Job.Project.Id.
                    var prePostTaskJobInstance = await dbContext.JobInstances.Include(x => x.Job)
                                                    .ThenInclude(x => x.Project)
                                                    .FirstAsync(new JobInstanceHasIdSpecification(jobInstance.Id));

                    await connectionService.SendStartJobInstancePreTaskIdsEventAsync(currentBot.UserName, currentBot.MachineName, jobInstance.JobId,
                                jobInstance.Id, botId, prePostTaskJobInstance.Job.Project.Id, $"{jobInstance.Id}PreT-S");

                    logger.LogInformation($"Successfully assigned bot {botId} to instance {jobInstance.Id}");
                }
                else
                {
                    logger.LogInformation($"Sending OLD PrePostTaskEventArgs to bot {botId}, version ({currentBot.Version})");

                    var botflowDto = await GetJobInstanceJsonAsync(jobInstance.Id);
                    await connectionService.SendStartJobInstancePreTaskEventAsync(currentBot.UserName, currentBot.MachineName, jobInstance.JobId,
                                botflowDto.BotflowJsonContent, jobInstance.Id, botId, botflowDto.ProjectId, $"{jobInstance.Id}PreT-S",
                                CVariableMapper.MapCVariableListToCVarList(jobInstance.InputVariables));

                    logger.LogInformation($"Successfully assigned bot {botId} to instance {jobInstance.Id}");
                }


                return true;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, TryAssignNextJobInstanceToBot, Error -> " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Returns the instance with its InputVariables loaded, or null when it is missing or the
        /// query fails.
        /// </summary>
        private async Task<JobInstance?> GetJobInstanceByIdAsync(int id)
        {
            try
            {
                var jobInstance = await dbContext.JobInstances.Include(x => x.InputVariables).FirstOrDefaultAsync(new JobInstanceHasIdSpecification(id));
                return jobInstance;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, GetJobInstanceByIdAsync, Error -> " + ex.Message);
                return null;
            }
        }

        private bool IsActive(WorkEventType status) => status == WorkEventType.Created || status == WorkEventType.Resumed;

        /// <summary>
        /// Like ResetBotTrackingState, except the tracker decides whether removing the bot
        /// completes the instance, and in that case a Failed event is stored instead of Stoped.
        /// </summary>
        public async Task ResetBotTrackingStateForWhenWorkItemFailed(int botId)
        {
            var jobInstanceId = workTracker.GetBotActiveJobInstanceId(botId);
            if (jobInstanceId != default)
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                var jobInstanceCompleted = workTracker.RemoveBotAndTryCompleteJobInstanceForWhenWorkItemFailed(botId, jobInstanceId);
                if (jobInstanceCompleted)
                {
                    await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Failed);
                }
            }
        }

        /// <summary>
        /// Same steps as FinishWorkItemAsync but without taking the guard. Used by SendBotWorkItem
        /// and SkipWorkItemForDatasetAsync, which already hold it.
        /// </summary>
        private async Task FinishWorkItemAsyncNoLock(int botId, int workItemId, int jobInstanceId, WorkEventType status, string message, IEnumerable<CRecord>? records = null)
        {
            var newWorkEvent = FinishWorkItem(botId, workItemId, jobInstanceId, status, message, records);

            if (newWorkEvent != null)
            {
                var resultData = await GetResultDataAsync(workItemId);
                if (resultData != null && newWorkEvent.ResultData != null && records != null)
                {
                    resultData.AddCRecords(records);
                    dbContext.ResultData.Update(resultData);
                    newWorkEvent.ResultData = resultData;
                }

                dbContext.WorkEvents.Add(newWorkEvent);
                await dbContext.SaveChangesAsync();
            }
        }

        /// <summary>
        /// NextBotTaskStateSwitch without the guard, for callers that already hold it. The status
        /// is read right before dispatch, so it reflects any change the caller just made.
        /// </summary>
        private async Task AssignNextWorkToBotNoLock(int jobInstanceId, int botId)
        {
            var bot = dbContext.BotsWithBotEvents.SingleOrDefault(b => b.Id == botId);

            var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);

            await NextBotTaskStateSwitch(jobInstanceId, bot, jobInstanceStatus);
        }

        /// <summary>
        /// A pause started by the bot. For a dataset instance only this bot's item is paused and
        /// the instance keeps running; otherwise the whole instance is paused. An unknown work item
        /// makes GetWorkItemAsync return null, and the exception that follows is logged here.
        /// </summary>
        public async Task PauseWorkItemFromBotAsync(int workItemId, int botId)
        {
            try
            {
                var workItemFromDb = await GetWorkItemAsync(workItemId, "pause");

                if (workItemFromDb.JobInstance.HasDataset)
                {
                    await PauseWorkItemForDatasetFromBotAsync(workItemFromDb.JobInstance.Id, workItemId, botId);
                }
                else
                {
                    await PauseJobInstanceFromBotAsync(workItemFromDb.JobInstance.Id, workItemId, botId);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, PauseWorkItemFromBotAsync, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Pauses the instance in the tracker and stores Paused bot, work and instance events.
        /// Unlike PauseJobInstanceAsync, no pause message is sent, and other bots are not touched.
        /// </summary>
        private async Task PauseJobInstanceFromBotAsync(int jobInstanceId, int workItemId, int botId)
        {
            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);

            if (jobInstanceStatus != QueuedJobInstanceStatus.Terminated &&
                jobInstanceStatus != QueuedJobInstanceStatus.Stopped &&
                jobInstanceStatus != QueuedJobInstanceStatus.Paused)
            {
                workTracker.PauseJobInstance(jobInstanceId);
                await UpdateBotStatus(botId, jobInstanceId, BotEventType.Paused);
                await UpdateWorkItemStatus(workItemId, botId, WorkEventType.Paused);
                await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Paused);
            }
            else
            {
                // log, supposed to be working, inconsistent state
                logger.LogWarning($"Attempted to pauseinstance {jobInstanceId} but the instance currently has an internal status of {jobInstanceStatus}.");
            }
        }

        /// <summary>
        /// Leaves the tracker unchanged and only records this bot and item as Paused. It does
        /// nothing once the instance is Completed or Terminated.
        /// </summary>
        private async Task PauseWorkItemForDatasetFromBotAsync(int jobInstanceId, int workItemId, int botId)
        {
            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);

            if (jobInstanceStatus == QueuedJobInstanceStatus.Completed ||
                jobInstanceStatus == QueuedJobInstanceStatus.Terminated)
            {
                return;
            }

            await UpdateBotStatus(botId, jobInstanceId, BotEventType.Paused);
            await UpdateWorkItemStatus(workItemId, botId, WorkEventType.Paused);
        }

        /// <summary>
        /// A resume started by the bot, split by dataset in the same way as the pause.
        /// </summary>
        public async Task ResumeWorkItemFromBotAsync(int workItemId, int botId)
        {
            try
            {
                var workItemFromDb = await GetWorkItemAsync(workItemId, "resume");

                if (workItemFromDb.JobInstance.HasDataset)
                {
                    await ResumeWorkItemForDatasetFromBotAsync(workItemFromDb.JobInstance.Id, workItemId, botId);
                }
                else
                {
                    await ResumeJobInstanceFromBotAsync(workItemFromDb.JobInstance.Id, workItemId, botId);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, ResumeWorkItemFromBotAsync, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// Clears a pending reset, then continues the tracker instance only if it is Paused,
        /// storing Resumed and Queued events plus Completed when the tracker reports it. Unlike
        /// ContinueJobInstanceAsync, no continue messages are sent and no idle bots are dispatched.
        /// </summary>
        private async Task ResumeJobInstanceFromBotAsync(int jobInstanceId, int workItemId, int botId)
        {
            try
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                var bot = await dbContext.BotsWithBotEvents.SingleOrDefaultAsync(b => b.Id == botId);

                if (bot.ResetRequired)
                {
                    await CompleteBotReset(bot.Id);
                }

                var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);

                if (jobInstanceStatus == QueuedJobInstanceStatus.Paused)
                {
                    var ret = workTracker.ContinueJobInstance(jobInstanceId);
                    await UpdateWorkItemStatus(workItemId, botId, WorkEventType.Resumed);
                    await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Queued);

                    if (ret == QueuedJobInstanceStatus.Completed)
                    {
                        await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Completed);
                        await nwcResponseService.BuildAndSendInitialInstanceFinishReport(jobInstanceId);
                    }
                }
                else
                {
                    // log, supposed to be working, inconsistent state
                    logger.LogWarning($"Attempted to continue instance {jobInstanceId} when it was not paused");
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, ResumeJobInstanceFromBotAsync, Error -> " + ex.Message);
            }


        }

        /// <summary>
        /// Stores the Resumed work event and clears a pending reset. Instance status and tracker
        /// are not changed.
        /// </summary>
        private async Task ResumeWorkItemForDatasetFromBotAsync(int jobInstanceId, int workItemId, int botId)
        {
            try
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                var bot = await dbContext.BotsWithBotEvents.SingleOrDefaultAsync(b => b.Id == botId);
                await UpdateWorkItemStatus(workItemId, botId, WorkEventType.Resumed);

                if (bot.ResetRequired)
                {
                    await CompleteBotReset(bot.Id);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, ResumeWorkItemForDatasetFromBotAsync, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// A skip on an instance without a dataset ends the whole instance. A skip on a dataset
        /// instance terminates only that item and moves the bot to its next step.
        /// </summary>
        public async Task SkipWorkItemAsync(int workItemId, int botId, IEnumerable<CRecord> records)
        {
            try
            {
                var workItemFromDb = await GetWorkItemAsync(workItemId, "skip");

                if (workItemFromDb.JobInstance.HasDataset)
                {
                    await SkipWorkItemForDatasetAsync(workItemFromDb.JobInstance.Id, workItemId, botId, records);
                }
                else
                {
                    await SkipJobInstanceAsync(workItemFromDb.JobInstance.Id, workItemId, botId);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, SkipWorkItemAsync, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// Cancels the bot, clears its reset flag, records Cancelled and Terminated, cancels the
        /// tracker instance, stores Stoped and sends the report. The final dispatch reads the
        /// status after cancelling, and that status decides whether the bot gets the post task or
        /// nothing.
        /// </summary>
        private async Task SkipJobInstanceAsync(int jobInstanceId, int workItemId, int botId)
        {
            try
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);
                if (jobInstanceStatus == QueuedJobInstanceStatus.Completed ||
                    jobInstanceStatus == QueuedJobInstanceStatus.Terminated)
                {
                    return;
                }

                var bot = await dbContext.BotsWithBotEvents.SingleOrDefaultAsync(b => b.Id == botId);

                connectionService.SendCancelEvent(bot.UserName, bot.MachineName);

                if (bot.ResetRequired)
                {
                    await CompleteBotReset(bot.Id);
                }

                await UpdateBotStatus(botId, jobInstanceId, BotEventType.Cancelled);

                // no need to increment failure/termination count, we just destroy the instance here and send to NWC
                await UpdateWorkItemStatus(workItemId, botId, WorkEventType.Terminated);

                workTracker.CancelJobInstance(jobInstanceId);
                await UpdateJobInstanceStatusAsync(jobInstanceId, JobInstanceEventType.Stoped);
                await nwcResponseService.BuildAndSendInitialInstanceFinishReport(jobInstanceId);

                await AssignNextWorkToBotNoLock(jobInstanceId, botId);

            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, SkipJobInstanceAsync, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Terminates one dataset item under the guard, then moves the bot on. The records are
        /// stored on the item's ResultData with a null message.
        /// </summary>
        private async Task SkipWorkItemForDatasetAsync(int jobInstanceId, int workItemId, int botId, IEnumerable<CRecord> records)
        {
            try
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);
                if (jobInstanceStatus == QueuedJobInstanceStatus.Completed ||
                    jobInstanceStatus == QueuedJobInstanceStatus.Terminated)
                {
                    return;
                }

                var bot = await dbContext.BotsWithBotEvents.SingleOrDefaultAsync(b => b.Id == botId);

                if (bot.ResetRequired)
                {
                    await CompleteBotReset(bot.Id);
                }

                // Runs before the Terminated event below is written, so it classifies the item by
                // its previous latest event. An item whose last event was Failed bumps
                // FailedCount; one last Created bumps TerminatedCount.
                await IncrementWorkItemFailedOrTerminatedCount(jobInstanceId, workItemId);
                await UpdateBotStatus(botId, jobInstanceId, BotEventType.Cancelled);

                await FinishWorkItemAsyncNoLock(botId, workItemId, jobInstanceId, WorkEventType.Terminated, null, records);
                await AssignNextWorkToBotNoLock(jobInstanceId, botId);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, SkipWorkItemForDatasetAsync, Error -> " + ex.Message);
            }

        }

        /// <summary>
        /// Increments FailedCount when the item's latest event is Failed, otherwise
        /// TerminatedCount. Events are sorted in memory after loading. An item with no events makes
        /// latestWorkEvent null; the exception is logged and nothing is counted.
        /// </summary>
        private async Task IncrementWorkItemFailedOrTerminatedCount(int jobInstanceId, int workItemId)
        {
            try
            {
                var workItemFromDb = await dbContext.WorkItems.Include(wi => wi.WorkEvents)
                                            .ThenInclude(wv => wv.FoxEvent)
                                            .FirstOrDefaultAsync(new WorkItemHasIdSpecification(workItemId));

                if (workItemFromDb == null)
                {
                    return;
                }

                var latestWorkEvent = workItemFromDb.WorkEvents
                                                .ToList()
                                                .OrderByDescending(ev => ev.FoxEvent.EventTime)
                                                .FirstOrDefault();

                if (latestWorkEvent.Status == WorkEventType.Failed)
                {
                    await IncrementFailedCount(jobInstanceId);
                }
                else
                {
                    await IncrementTerminatedCount(jobInstanceId);
                }

            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, IncrementWorkItemFailedOrTerminatedCount, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Adds one to the instance's FailedCount, retrying on concurrency conflicts. A missing
        /// instance throws NotFoundException, which is only logged.
        /// </summary>
        public async Task IncrementFailedCount(int instanceId)
        {
            try
            {
                var jobInstanceHasIdSpecification = new JobInstanceHasIdSpecification(instanceId);
                var instanceFromDatabase = await dbContext.JobInstances.FirstOrDefaultAsync(jobInstanceHasIdSpecification);
                if (instanceFromDatabase == null)
                {
                    throw new NotFoundException("Instance does not exist");
                }

                instanceFromDatabase.FailedCount++;

                // Retry logic
                var saved = false;
                // Loops for as long as SaveChangesAsync raises DbUpdateConcurrencyException. Any
                // other exception leaves the loop and goes to the outer catch.
                while (!saved)
                {
                    try
                    {
                        await dbContext.SaveChangesAsync();
                        saved = true;
                    }
                    catch (DbUpdateConcurrencyException ex)
                    {
                        foreach (var entry in ex.Entries)
                        {
                            if (entry.Entity is JobInstance)
                            {
                                // On a conflict, the stored value is re-read and the proposed
                                // value is set to stored plus one. Example: this context read 3,
                                // another writer saved 4, so 5 is proposed. Setting OriginalValues
                                // to the stored values lets the next save pass the concurrency
                                // check.
                                var proposedValues = entry.CurrentValues;
                                var databaseValues = await entry.GetDatabaseValuesAsync();
                                var failedCount = (int)databaseValues["FailedCount"];
                                proposedValues["FailedCount"] = failedCount + 1;
                                entry.OriginalValues.SetValues(databaseValues);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, IncrementFailedCount, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Same retry scheme as IncrementFailedCount, applied to TerminatedCount.
        /// </summary>
        public async Task IncrementTerminatedCount(int instanceId)
        {
            try
            {
                var jobInstanceHasIdSpecification = new JobInstanceHasIdSpecification(instanceId);
                var instanceFromDatabase = await dbContext.JobInstances.FirstOrDefaultAsync(jobInstanceHasIdSpecification);
                if (instanceFromDatabase == null)
                {
                    throw new NotFoundException("Instance does not exist");
                }

                instanceFromDatabase.TerminatedCount++;

                // Retry logic
                var saved = false;
                while (!saved)
                {
                    try
                    {
                        await dbContext.SaveChangesAsync();
                        saved = true;
                    }
                    catch (DbUpdateConcurrencyException ex)
                    {
                        foreach (var entry in ex.Entries)
                        {
                            if (entry.Entity is JobInstance)
                            {
                                // Example: the local copy read 2, the database now holds 3, so 4
                                // is written on the retry.
                                var proposedValues = entry.CurrentValues;
                                var databaseValues = await entry.GetDatabaseValuesAsync();
                                var terminatedCount = (int)databaseValues["TerminatedCount"];
                                proposedValues["TerminatedCount"] = terminatedCount + 1;
                                entry.OriginalValues.SetValues(databaseValues);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, IncrementTerminatedCount, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Returns the item with its JobInstance loaded. A missing item or a missing instance
        /// throws inside the try, is logged, and comes back as null. Callers then fail on the null,
        /// so their own catch logs a second message.
        /// </summary>
        private async Task<WorkItem?> GetWorkItemAsync(int workItemId, string action)
        {
            try
            {
                var workItemFromDb = await dbContext.WorkItems.Include(wi => wi.JobInstance)
                                                    .FirstOrDefaultAsync(new WorkItemHasIdSpecification(workItemId));

                if (workItemFromDb == null)
                {
                    logger.LogWarning($"Trying to {action} a work item that does not exist. Work item id: {workItemId}");
                    throw new NotFoundException($"Work item with id {workItemId} does not exist.");
                }

                if (workItemFromDb.JobInstance == null)
                {
                    logger.LogWarning($"Trying to {action} a work item that does not belong to a job instance. Work item id: {workItemId}");

                    throw new NotFoundException($"Work item with id {workItemId} does not belong to a job instance.");
                }

                return workItemFromDb;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, GetWorkItemAsync, Error -> " + ex.Message);
                return null;
            }

        }

        /// <summary>
        /// Rejects work item id 0, then sends a dataset instance's errors to per-item handling and
        /// any other instance's errors to instance handling. Every exception is logged here and not
        /// rethrown.
        /// </summary>
        public async Task HandleWorkItemErrorAsync(int workItemId, int botId, string errorMessage, IEnumerable<CRecord>? records)
        {
            try
            {
                if (workItemId == default)
                {
                    throw new ArgumentOutOfRangeException(nameof(workItemId), "workItemId cannot be 0.");
                }

                var workItemFromDb = await GetWorkItemAsync(workItemId, "handle error event");

                if (workItemFromDb.JobInstance.HasDataset)
                {
                    await HandleWorkItemErrorForDatasetAsync(workItemFromDb.JobInstance.Id, workItemId, botId, errorMessage, records);
                }
                else
                {
                    await HandleJobInstanceErrorAsync(workItemFromDb.JobInstance.Id, workItemId, botId, errorMessage);
                }

            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, HandleWorkItemErrorAsync, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Stores a Failed work event with the error, an Error bot event and the bot's reset flag.
        /// The tracker is not changed here, and since there is no catch, exceptions go to
        /// HandleWorkItemErrorAsync.
        /// </summary>
        private async Task HandleJobInstanceErrorAsync(int jobInstanceId, int workItemId, int botId, string errorMessage)
        {
            using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

            var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);
            if (jobInstanceStatus == QueuedJobInstanceStatus.Completed ||
                jobInstanceStatus == QueuedJobInstanceStatus.Terminated)
            {
                return;
            }

            await UpdateWorkItemStatusWithMessage(workItemId, botId, WorkEventType.Failed, errorMessage);
            await SendBotEvent(jobInstanceId, botId, BotEventType.Error, errorMessage);
            await SetBotToErrorState(botId);
        }

        /// <summary>
        /// Stamps the records as Failed with the error message. It then appends them to the item's
        /// existing ResultData, or builds a new one, stores the Failed work event, and puts the bot
        /// into the error state.
        /// </summary>
        private async Task HandleWorkItemErrorForDatasetAsync(int jobInstanceId, int workItemId, int botId, string errorMessage, IEnumerable<CRecord> records)
        {
            try
            {
                using var _ = JobInstanceGuard.AcquireLock(jobInstanceId);

                var jobInstanceStatus = workTracker.GetJobInstanceStatus(jobInstanceId);
                if (jobInstanceStatus == QueuedJobInstanceStatus.Completed ||
                    jobInstanceStatus == QueuedJobInstanceStatus.Terminated)
                {
                    return;
                }

                jobHelper.SetCRecordFields(records, WorkEventType.Failed, errorMessage);

                // Result data  already exist when retrying a failed work item, this will append the crecords to it
                var resultData = await GetResultDataAsync(workItemId);
                if (resultData != null)
                {
                    resultData.AddCRecords(records);
                    dbContext.ResultData.Update(resultData);
                }
                else
                {
                    resultData = jobHelper.BuildResultData(botId, workItemId, jobInstanceId, records);
                }

                // A null event from the helper skips the save, but the bot is still marked Error
                // and flagged for reset.
                var eventWork = jobHelper.CreateWorkEvent(botId, workItemId, WorkEventType.Failed, errorMessage, resultData);

                if (eventWork != null)
                {
                    dbContext.WorkEvents.Add(eventWork);
                    await dbContext.SaveChangesAsync();
                }

                await SendBotEvent(jobInstanceId, botId, BotEventType.Error, errorMessage);
                await SetBotToErrorState(botId);
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, HandleWorkItemErrorForDatasetAsync, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Returns the item's existing ResultData, or null when there is none or the query fails.
        /// </summary>
        private async Task<ResultData?> GetResultDataAsync(int workItemId)
        {
            try
            {
                var result = await dbContext.ResultData.FirstOrDefaultAsync(new ResultDataHasWorkItemIdSpecification(workItemId));
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, GetResultDataAsync, Error -> " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Picks up instances that StartJob saved for a dataset: not deleted, with no work items
        /// and no events. Once queued they have work items, and once failed they have an event, so
        /// neither is picked again. An instance that hits an error before either is stored stays
        /// eligible and is retried on the next call.
        /// </summary>
        public async Task QueueDatasetInstancesAsync()
        {
            foreach (var instance in await dbContext.JobInstances
                                                        .Include(x => x.InputVariables)
                                                        .Include(x => x.WorkItems)
                                                        .Include(x => x.JobInstanceEvents)
                                                        .Where(new JobInstanceHasDatasetSpecification(hasDataset: true))
                                                        .Where(new JobInstanceHasNoWorkItemSpecification())
                                                        .Where(new JobInstanceIsDeletedSpecification(isDeleted: false))
                                                        .Where(new JobInstanceHasNoEventsSpecification())
                                                        .ToListAsync())
            {
                await QueueDatasetInstance(instance);
            }
        }

        // Handles dequeueing the dataset jobbotflow run.
        private async Task QueueDatasetInstance(JobInstance instance)
        {
            // Turns a saved dataset instance into a queued one. Each stage can cancel the instance
            // with a stored reason: the job is missing, no bot is enabled, the dataset fails
            // validation, records cannot be read, or work items cannot be built or queued. On
            // success, work items are saved, the instance is tracked and run data is sent.
            try
            {
                var jobBotflowToRun = await dbContext.Jobs
                                                     .IncludeBots()
                                                     .IncludeDataRows()
                                                     .Include(x => x.Project).ThenInclude(x => x.File).ThenInclude(x => x.Content)
                                                     .Include(x => x.BotMachines)
                                                     .SingleOrDefaultAsync(job => job.Id == instance.JobId);

                if (jobBotflowToRun == null)
                {
                    // The job was removed after the instance was saved, so the instance is
                    // cancelled instead of queued.
                    await FailJobInstance(instance, JobInstanceEventType.Cancelled, "Botflow no longer exists.");
                    logger.LogError("WorkCoordinator, QueueDatasetInstance, Failed to queue instance because botflow no longer exists.");
                    return;
                }

                EnabledBotSetDto enabledBotsDto = await GetLegalBotsForJob(jobBotflowToRun);
                if (!enabledBotsDto.AtLeastOneBotEnabled)
                {
                    logger.LogWarning($"WorkCoordinator, QueueDatasetInstance, Botflow {jobBotflowToRun.Name} was started and was immediately " +
                                                                                $"failed: no enabled bots");
                    await FailJobInstance(instance, JobInstanceEventType.Cancelled, "None of the assigned bots were enabled, instance canceled on creation.");

                    return;
                }

                IEnumerable<IEnumerable<CRecord>> datasetRecords = null;
                string failureReason = String.Empty;

                if (!jobBotflowHelper.ValidateDataset(jobBotflowToRun, out failureReason))
                {
                    await FailJobInstance(instance, JobInstanceEventType.Cancelled, failureReason);
                    logger.LogError($"WorkCoordinator, QueueDatasetInstance, Failed to validate dataset when creating the instance for botlfow ${jobBotflowToRun.Name}.");
                    return;
                }

                var bytes = jobBotflowToRun.Project?.File?.Content?.Bytes;
                var fileContent = Encoding.UTF8.GetString(encryptedFileService.GetUnprotectedFileContent(bytes));

                try
                {
                    // Records are read only when the botflow content says a dataset is required.
                    // Otherwise datasetRecords stays null and is passed on as null.
                    if (datasetHelper.IsDatasetRequired(fileContent))
                    {
                        datasetRecords = datasetHelper.GetDatasetRecords(jobBotflowToRun.DatasetFilePath, fileContent, out failureReason);

                        // Only null records together with a non-blank reason cancel the instance.
                        // Null records with a blank reason carry on with null.
                        if (datasetRecords == null && !string.IsNullOrWhiteSpace(failureReason))
                        {
                            await FailJobInstance(instance, JobInstanceEventType.Cancelled, failureReason);
                            logger.LogError($"WorkCoordinator, QueueDatasetInstance, Failed to get dataset records when creating the instance for botlfow ${jobBotflowToRun.Name}.");
                            return;
                        }
                    }
                }
                catch (ArgumentException)
                {
                    // The helper signals a null or empty path or content with ArgumentException;
                    // that case is stored as this fixed reason.
                    await FailJobInstance(instance, JobInstanceEventType.Cancelled, "Dataset file path or botflow content is null or empty.");
                    logger.LogError("WorkCoordinator, QueueDatasetInstance, Dataset file path or botflow content is null or empty. There will be no dataset records to be processed.");
                    return;
                }
                try
                {
                    var workItems = workHelper.BuildWorkItems(instance, datasetRecords);

                    await stateTracker.AddActiveJobInstance().UpdateStateAsync();

                    dbContext.WorkItems.AddRange(workItems);
                    await dbContext.SaveChangesAsync();

                    // The parallel flag is true when more than one work item was built: 10 rows
                    // give true, 1 gives false. Ids are read after the save and ordered by
                    // DataFileRowId.
                    var queuedJobInstance = workHelper.BuildAndEnqueueJobInstance(instance.Id, workItems.Count > 1, instance.WorkItems.OrderBy(w => w.DataFileRowId).Select(x => x.Id),
                                                                                    enabledBotsDto.LegalBotsSet, instance.InputVariables, instance.JobId);

                    workTracker.TrackJobInstance(queuedJobInstance);
                    try
                    {
                        await botflowService.SendBotflowRunDataToLicenseServer(jobBotflowToRun);
                    }
                    catch (Exception ex)
                    {
                        logger.LogError("WorkCoordinator, QueueDatasetInstance, Failed to send botflow run data to RPA API. Error: " + ex.Message);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while building, saving or tracking cancels the instance with a
                    // generic reason.
                    await FailJobInstance(instance, JobInstanceEventType.Cancelled, "Failed to process dataset records.");
                    logger.LogError("WorkCoordinator, QueueDatasetInstance, Failed to process dataset records. Error: " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, QueueDatasetInstance, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// For dataset instances only, adds the tracker's still-queued item count to
        /// TerminatedCount, using the same retry scheme as the counters above. Example: 5 items
        /// queued and a stored count of 2 give 7. It does nothing when the instance is missing, has
        /// no dataset, or is not tracked.
        /// </summary>
        public async Task SetTerminatedCountWhenTerminatingInstance(int instanceId)
        {
            try
            {
                var jobInstanceHasIdSpecification = new JobInstanceHasIdSpecification(instanceId);
                var instanceFromDatabase = await dbContext.JobInstances.FirstOrDefaultAsync(jobInstanceHasIdSpecification);
                if (instanceFromDatabase == null || !instanceFromDatabase.HasDataset)
                {
                    return;
                }

                var jobInstance = workTracker.TryGetJobInstanceById(instanceId);
                if (jobInstance == null)
                {
                    return;
                }

                var queuedWorkItemCount = jobInstance.QueuedWorkItems.Count();

                instanceFromDatabase.TerminatedCount += queuedWorkItemCount;

                // Retry logic
                var saved = false;
                while (!saved)
                {
                    try
                    {
                        await dbContext.SaveChangesAsync();
                        saved = true;
                    }
                    catch (DbUpdateConcurrencyException ex)
                    {
                        foreach (var entry in ex.Entries)
                        {
                            if (entry.Entity is JobInstance)
                            {
                                var proposedValues = entry.CurrentValues;
                                var databaseValues = await entry.GetDatabaseValuesAsync();
                                var terminatedCount = (int)databaseValues["TerminatedCount"];
                                // On a conflict, the whole queued count is added again to the
                                // freshly read stored value, not just one.
                                proposedValues["TerminatedCount"] = terminatedCount + queuedWorkItemCount;
                                entry.OriginalValues.SetValues(databaseValues);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger.LogError("WorkCoordinator, SetTerminatedCountWhenTerminatingInstance, Error -> " + ex.Message);
            }
        }
    }
}
