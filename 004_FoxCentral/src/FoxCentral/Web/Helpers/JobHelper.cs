/*
 * Decides which scheduled jobs are due to run, builds new job instances, work events and result
 * data, and turns instance events into display text and CSS classes. ShouldHaveFired asks the
 * schedule helper for the next execution after the last check and looks up the job's latest
 * instance and its events in the database context. When a run may start, it saves that execution
 * time to the schedule through UpdateLastExecutionDate before returning true. GetJobsToInstance
 * filters schedules with that check. The status methods read the latest instance event by event
 * time, and the result-record methods read and write CRecords by the keys RECORDNMBR, PROCESSED
 * and BOT_ERRORMSG.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Integration.Models;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using Microsoft.Extensions.Logging;
using Quartz;
using System.Data;

namespace FoxCentral.Web.Helpers
{
    public class JobHelper : IJobHelper
    {
        /// <summary>
        /// Supplies the next execution time of a schedule after a given instant.
        /// </summary>
        private readonly IScheduleHelper scheduleHelper;

        /// <summary>
        /// Used only to name new instances in CreateJobInstance.
        /// </summary>
        private readonly IJobBotflowHelper jobBotflowHelper;

        /// <summary>
        /// ShouldHaveFired and UpdateLastExecutionDate both use this context, and the schedule
        /// update is saved through it with SaveChanges.
        /// </summary>
        private readonly FoxCentralContext dbContext;

        private readonly ILogger<JobHelper> logger;
        /// <summary>
        /// Reports a bot's status as a string; ShouldHaveFired treats only "Ready" as free to take
        /// a new instance.
        /// </summary>
        private readonly IBotHelper botHelper;

        public JobHelper(
            IScheduleHelper scheduleHelper,

            IJobBotflowHelper jobBotflowHelper,
            FoxCentralContext dbContext,
            ILoggerFactory loggerFactory,
            IBotHelper botHelper)
        {
            this.scheduleHelper = scheduleHelper ?? throw new ArgumentNullException(nameof(scheduleHelper));
            this.jobBotflowHelper = jobBotflowHelper ?? throw new ArgumentNullException(nameof(jobBotflowHelper));
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            // The factory is checked before use because only the typed logger created from it is
            // kept.
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            this.logger = loggerFactory.CreateLogger<JobHelper>();

            this.botHelper = botHelper ?? throw new ArgumentNullException(nameof(botHelper));
        }

        // Evaluates if a schedule should have fired since the last check
        public bool ShouldHaveFired(Schedule schedule, DateTimeOffset lastCheckTime)
        {
            // Any exception from the schedule helper or the database is caught below, logged and
            // turned into false, so callers get false rather than an exception. Every path that
            // returns true has first saved the new LastExecutionDate.
            try
            {
                // Read once so the whole check uses a single upper bound for the window.
                DateTimeOffset now = DateTimeOffset.UtcNow;

                // Example: last check at 10:00, now 10:05, and a next execution after 10:00 of
                // 10:02 gives a value inside the window; if LastExecutionDate is already 10:02, an
                // earlier pass handled that run and it is not fired again.
                var nextExecution = scheduleHelper.GetNextExecution(schedule, lastCheckTime);

                // The next execution must fall within the window from lastCheckTime to now; with
                // no next execution, one still in the future, or the run that already fired (the
                // next window starts when this pass started), nothing fires and the last
                // execution date stays unchanged.
                bool nextExecutionExists = nextExecution.HasValue && nextExecution >= lastCheckTime && nextExecution <= now && nextExecution != schedule.LastExecutionDate;
                // There are three cases from here: no earlier instance fires; a latest instance
                // with events fires only if it has ended; a latest instance without events fires
                // only when multiple instances are allowed and a bot is ready.
                if (nextExecutionExists)
                {
                    // Check to see if the botflow already has Queued, Running or Paused instance
                    JobInstance? latestJobInstance = dbContext.JobInstances.Any(job => job.JobId == schedule.JobId)
                        ? dbContext.JobInstances.Where(job => job.JobId == schedule.JobId).OrderByDescending(instance => instance.Id).FirstOrDefault()
                        : null;

                    // The latest instance is the one with the highest Id. The Any check in the
                    // query above sends a job with no instances straight to the else branch.
                    if (latestJobInstance != null)
                    {
                        //See if the JobInstance has any events; without events the instance of that botflow is still Queued, Running or Paused.
                        List<JobInstanceEvent>? jobInstanceEvent = dbContext.JobInstanceEvents.Any(jobInstanceEvents => jobInstanceEvents.JobInstanceId == latestJobInstance.Id)
                            ? dbContext.JobInstanceEvents.Where(jobInstanceEvents => jobInstanceEvents.JobInstanceId == latestJobInstance.Id).ToList()
                            : null;

                        // The events list is null rather than empty when there are no events, so
                        // this null test is what detects an unfinished instance.
                        if (jobInstanceEvent == null) // No Event instance, so the job instance is Queued, Running or Paused
                        {
                            // Settings come from the row with key 1; if that row is missing, the
                            // schedule does not fire.
                            Settings? settings = dbContext.Settings.Find(1);

                            // The global setting and the project's flag must both be on before a
                            // second concurrent instance is considered; if either is off, the
                            // method returns false and LastExecutionDate is left unchanged.
                            if (settings != null)
                            {
                                // check if the box checking allowing multiple botflow instances is allowed
                                if (settings.ShowRunMultipleBotflowInstancesCheckbox)
                                {
                                    // Check if the project allows multiple instances of a botflow
                                    if (schedule.Job.Project!.AllowMultipleBotflowInstances)
                                    {
                                        //find the job that is expected to run
                                        Job jobToInstanceWithBots = dbContext.Jobs.IncludeBots().FirstOrDefault(j => j.Id == schedule.JobId);

                                        // Look for available bot(s)
                                        if (jobToInstanceWithBots.Bots != null)
                                        {
                                            // A bot count other than one, including zero, goes on
                                            // to the bot check, as does a single bot when the job
                                            // has a dataset path. A single bot with an empty
                                            // dataset path is taken as busy with the existing
                                            // instance.
                                            if (jobToInstanceWithBots.Bots.Count != 1 || jobToInstanceWithBots.DatasetFilePath != "")
                                            {
                                                // The first bot whose status is Ready decides the
                                                // result; bots are checked in the collection's order
                                                // and later bots are not queried. With no bots, the
                                                // loop ends and the method returns false.
                                                foreach (var botJob in jobToInstanceWithBots.Bots)
                                                {
                                                    string botStatus = botHelper.GetBotStatus(botJob.Bot);

                                                    // At least 1 bot is Ready so the job should run
                                                    if (botStatus == "Ready")
                                                    {
                                                        // Saving the execution time before returning true is
                                                        // what makes the nextExecution != LastExecutionDate
                                                        // test reject this same run on a later pass.
                                                        bool successfullyUpdatedSchedule = UpdateLastExecutionDate(schedule.Id, nextExecution);

                                                        if (successfullyUpdatedSchedule)
                                                        {
                                                            logger.LogInformation("ShouldHaveFired, Succeeded -> Running Botflow -> " + schedule.Job.Name);
                                                            return true;
                                                        }

                                                        logger.LogError("ShouldHaveFired, Error -> Failed to update the LastExcecutionDate in the Database!");

                                                        // A failed save returns false, so the job is not
                                                        // started with an unrecorded execution time.
                                                        return false;
                                                    }
                                                }

                                                // Box checked, but none of the job's bots is ready
                                                return false;
                                            }
                                            else
                                            {
                                                // Project has only 1 bot

                                                // Box Checked, we already have an instance in the DB for that botflow, not ready to run again
                                                return false;
                                            }
                                        }
                                        else
                                        {
                                            // Without a bots collection on the job, no bot can
                                            // take the new instance.
                                            return false;
                                        }
                                    }
                                    else
                                    {
                                        // Checkbox will be there but not checked based on the project settings

                                        // Project did not allow multiple instance of a single botflow, we already have an instance in the DB for that botflow not ready to run again
                                        logger.LogInformation("ShouldHaveFired, Botflow -> " + schedule.Job.Name + " ,already has an instance Queued or Running!");
                                        return false;
                                    }
                                }
                                else
                                {
                                    // box unchecked and another instance of the botflow is still active
                                    logger.LogInformation("ShouldHaveFired, Botflow -> " + schedule.Job.Name + " ,already has an instance Queued or Running!");
                                    return false;
                                }
                            }
                            else
                            {
                                return false;
                            }
                        }
                        else // As there is an event, check if there is a complete/early finish event
                        {
                            // Checks all events (there can be multiple "paused" events) for a complete/early finish event
                            bool hasCancelCompleteEvent = jobInstanceEvent.Any(jobInstanceEvent => jobInstanceEvent.Status == JobInstanceEventType.Completed || jobInstanceEvent.Status == JobInstanceEventType.FinishedEarly);
                            // Only a Completed or FinishedEarly event counts as ended; an instance
                            // whose events are only Running, Paused or Canceled blocks the
                            // schedule.
                            if (hasCancelCompleteEvent) // But since it has the event, set lastexecution date to nextexecution
                            {
                                bool successfullyUpdatedSchedule = UpdateLastExecutionDate(schedule.Id, nextExecution);

                                if (successfullyUpdatedSchedule)
                                {
                                    logger.LogInformation("ShouldHaveFired, Succeeded -> Running Botflow -> " + schedule.Job.Name);
                                    return true;
                                }

                                logger.LogError("ShouldHaveFired, Error -> Failed to update the LastExcecutionDate in the Database!");

                                return false;
                            }
                            else
                            {
                                //But if there is no complete/early finish event, do not instance
                                logger.LogInformation("ShouldHaveFired, Botflow -> " + schedule.Job.Name + " ,already has an instance Queued or Running!");
                                return false;
                            }
                        }
                    }
                    else // didn't find an instance
                    {
                        // set lastexecution date to nextexecution

                        bool successfullyUpdatedSchedule = UpdateLastExecutionDate(schedule.Id, nextExecution);

                        // As on the other firing paths, this returns true only when the new
                        // LastExecutionDate was stored.
                        if (successfullyUpdatedSchedule)
                        {
                            logger.LogInformation("ShouldHaveFired, Succeeded -> Running Botflow -> " + schedule.Job.Name);
                            return true;
                        }

                        logger.LogError("ShouldHaveFired, Error -> Failed to update the LastExcecutionDate in the Database!");

                        return false;
                    }
                }
                // Reached when the next execution is missing, outside the window, or already
                // recorded.
                return false;
            }
            catch (Exception ex)
            {
                // Only the message is logged; the exception is not rethrown.
                logger.LogError("ShouldHaveFired, Error -> " + ex.Message);
                return false;
            }
        }

        // Update the schedules LastExcecutionDate in the Database so that it tracks correctly
        public bool UpdateLastExecutionDate(int ScheduleId, DateTimeOffset? lastExecutionDate)
        {
            // Returns false without throwing when the schedule id is unknown or saving fails; a
            // null lastExecutionDate sets the stored date to null.
            try
            {
                // The Any query checks that the schedule exists before Find loads the tracked
                // entity, so an unknown id yields null and a logged error.
                Schedule? schedule = dbContext.Schedules.Any(schedule => schedule.Id == ScheduleId)
                   ? dbContext.Schedules.Find(ScheduleId)
                   : null;

                if (schedule == null)
                {
                    logger.LogError("UpdateLastExecutionDate, Error -> Can not find the Schedule in the Database.");
                    return false;
                }

                schedule.LastExecutionDate = lastExecutionDate;

                // SaveChanges also persists any other pending changes this shared context is
                // tracking.
                dbContext.SaveChanges();

                return true;
            }
            catch (Exception ex)
            {
                logger.LogError("UpdateLastExecutionDate, Error -> " + ex.Message);
                return false;
            }
        }

        public IEnumerable<Job> GetJobsToInstance(IEnumerable<Schedule> schedules, DateTimeOffset lastCheckTime)
        {
            // The query is deferred, so ShouldHaveFired, including its database update, runs each
            // time the result is enumerated, not when this method returns.
            return schedules.Where(schedule => this.ShouldHaveFired(schedule, lastCheckTime)).Select(s => s.Job);
        }

        public JobInstance CreateJobInstance(Job job, string callbackUri, string correlationId, IEnumerable<InputVariable> inputVariables, IEnumerable<int> allowedBotIds, bool hasDataset, string originator)
        {
            // Input variables are copied into a list with ToList; the published timestamp is null
            // when the job has no project loaded.
            JobInstance jobInstance = new()
            {
                CreatedTimestamp = DateTimeOffset.UtcNow,
                Job = job,
                NwcCallbackUri = callbackUri,
                NwcCorrelationId = correlationId,
                InputVariables = inputVariables.ToList(),
                Name = jobBotflowHelper.GetJobBotflowName(job),
                JobPublishedTimestamp = job.Project?.LastPublished,
                HasDataset = hasDataset,
                Originator = originator
            };

            // Each allowed bot id becomes a JobInstanceBot linked back to this instance. With null
            // ids, JobInstanceBots is not assigned here; an empty sequence yields an empty list.
            if (allowedBotIds != null)
            {
                jobInstance.JobInstanceBots = new List<JobInstanceBot>();

                foreach (var botId in allowedBotIds)
                {
                    jobInstance.JobInstanceBots.Add(new JobInstanceBot
                    {
                        JobInstance = jobInstance,
                        BotId = botId
                    });
                }
            }

            return jobInstance;
        }

        public bool HasActiveWorkItems(JobInstance instance)
        {
            // Needs WorkItems and their WorkEvents to be loaded; an instance with no work items
            // has none active.
            return instance.WorkItems.Any(workItem => IsActiveWorkItem(workItem));
        }

        public WorkEvent CreateWorkEvent(int botId, int workItemId, WorkEventType status, string message = null, ResultData? resultData = null)
        {
            var workEvent = new WorkEvent
            {
                BotId = botId,
                WorkItemId = workItemId,
                FoxEvent = FoxEvent.Now(message),
                Status = status
            };

            // ResultData is assigned only when supplied, so a null argument leaves the property as
            // WorkEvent initializes it.
            if (resultData != null)
            {
                workEvent.ResultData = resultData;
            }
            return workEvent;
        }

        public bool IsActiveWorkItem(WorkItem workItemWithWorkEvents)
        {
            // A work item counts as active until it has any work event, whatever that event's
            // status.
            return !workItemWithWorkEvents.WorkEvents.Any();
        }

        public IEnumerable<EnabledBotDto> ExtractBotDtos(IEnumerable<Bot> bots)
        {
            // The projection is lazy, so the bots are read only when the result is enumerated.
            var botIdEnabledList = bots.Select(bot => new EnabledBotDto
            {
                BotId = bot.Id,
                Enabled = bot.Enabled
            });

            return botIdEnabledList;
        }

        public ResultData? BuildResultData(int botId, int workItemId, int jobInstanceId, IEnumerable<CRecord>? resultRecords = null)
        {
            // Null records give null result data, so a work event built from it carries no result
            // data.
            if (resultRecords == null)
            {
                return null;
            }

            var resultData = new ResultData
            {
                JobInstanceId = jobInstanceId,
                WorkItemId = workItemId,
                DataFileRowId = GetDatasetRowId(resultRecords)
            };
            // DataFileRowId above is null unless a RECORDNMBR record holds a positive integer.
            resultData.AddCRecords(resultRecords);
            return resultData;
        }

        public bool IsPaused(JobInstance jobInstance)
        {
            // The latest event is chosen by event time. A null events collection, or no events,
            // gives null and therefore false; IsCanceled below applies the same rule to Canceled.
            var lastEvent = jobInstance.JobInstanceEvents?.OrderByDescending(x => x?.FoxEvent?.EventTime)?.FirstOrDefault();
            return lastEvent?.Status == JobInstanceEventType.Paused;
        }

        public bool IsCanceled(JobInstance jobInstance)
        {
            var lastEvent = jobInstance.JobInstanceEvents?.OrderByDescending(x => x?.FoxEvent?.EventTime)?.FirstOrDefault();
            return lastEvent?.Status == JobInstanceEventType.Canceled;
        }

        public JobInstanceViewData GetInstanceViewData(JobInstance instance)
        {
            // Errors counts Error work events across all work items. The status comes from the
            // latest instance event by time, or, when there is none, from whether any work item
            // has an event yet.
            var workEvents = instance.WorkItems.SelectMany(workItem => workItem.WorkEvents).ToList();
            var errors = workEvents.Count(workEvent => workEvent.Status == WorkEventType.Error);
            bool hasBeenStarted = instance.WorkItems.Any(workItem => workItem.WorkEvents.Any());
            var lastEvent = instance.JobInstanceEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).FirstOrDefault();
            string status = GetJobInstanceViewStatus(lastEvent, hasBeenStarted);
            return new JobInstanceViewData
            {
                Errors = errors,
                Status = status
            };
        }

        public JobInstance? GetLastJobInstance(Job job)
        {
            // Picks the latest instance by creation timestamp; returns null when Instances is null
            // or empty.
            return job.Instances?.OrderByDescending(instance => instance.CreatedTimestamp).FirstOrDefault();
        }

        public string GetLastJobInstanceStatus(Job job)
        {
            // Same selection as GetLastJobInstance; a job with no instances shows "Not queued"
            // instead of a derived status.
            JobInstance? lastInstance = job.Instances?.OrderByDescending(instance => instance.CreatedTimestamp).FirstOrDefault();

            if (lastInstance == null)
            {
                return "Not queued";
            }
            bool hasBeenStarted = lastInstance.WorkItems.Any(workItem => workItem.WorkEvents.Any());
            var lastEvent = lastInstance.JobInstanceEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).FirstOrDefault();

            return GetJobInstanceViewStatus(lastEvent, hasBeenStarted);
        }

        public string GetJobInstanceStatusStyle(string jobInstanceStatus)
        {
            // Matches the exact strings produced by GetJobInstanceViewStatus; "Paused", "Canceled"
            // and every other status fall through to the neutral class.
            if (jobInstanceStatus == "Running")
            {
                return "text-info";
            }
            else if (jobInstanceStatus == "Completed")
            {
                return "text-success";
            }
            else
            {
                return "text-none";
            }
        }

        public string GetCompletionDateDisplay(JobInstance? instanceWithEvents)
        {
            // Takes the first Completed event in the collection's order, not the latest by time.
            // The cast to nullable makes FirstOrDefault return null, not a default date, when
            // there is none.
            var lastCompletedEvent = instanceWithEvents?.JobInstanceEvents
                .Where(ev => ev.Status == JobInstanceEventType.Completed)
                .Select(ev => (DateTimeOffset?)ev.FoxEvent.EventTime)
                .FirstOrDefault();

            // A null instance or no Completed event shows "---"; otherwise the event's DateTime is
            // formatted as day, abbreviated month, year and time.
            return lastCompletedEvent switch
            {
                DateTimeOffset date when lastCompletedEvent.HasValue => date.DateTime.ToString("d MMM yyyy - HH:mm tt"),
                _ => "---"
            };
        }

        private string GetJobInstanceViewStatus(JobInstanceEvent? lastJobInstanceEvent, bool hasBeenStarted)
        {
            // With no instance event, the text depends on whether any work item has started: none
            // gives the waiting text, otherwise "Running". Any unlisted enum value throws.
            return lastJobInstanceEvent?.Status switch
            {
                null when !hasBeenStarted => "Waiting for available bots...",
                null => "Running",
                JobInstanceEventType.Running => "Running",
                JobInstanceEventType.Paused => "Paused",
                JobInstanceEventType.FinishedEarly => "Finished early",
                JobInstanceEventType.Canceled => "Canceled",
                JobInstanceEventType.Completed => "Completed",
                _ => throw new InvalidOperationException("Illegal logic performed")
            };
        }

        /// <summary>
        /// Example: a RECORDNMBR value of "12" gives 12, while "0", "-3", a non-number or a missing
        /// record gives null.
        /// </summary>
        public int? GetDatasetRowId(IEnumerable<CRecord> resultRecords)
        {
            if (resultRecords == null)
            {
                return null;
            }

            // Only the first record with this key is used.
            var recordNumberRecord = resultRecords.FirstOrDefault(record => record.Key.Equals("RECORDNMBR"));

            return recordNumberRecord switch
            {
                { Value.Value: var val } when val != null &&
                                              int.TryParse(val.ToString(), out int result) &&
                                              result > 0 => result,
                _ => null
            };
        }

        /// <summary>
        /// Changes the given records in place. Success marks PROCESSED true; Error marks it false
        /// and writes the bot error message into BOT_ERRORMSG if that record exists. Other
        /// statuses, null records or a missing PROCESSED record change nothing.
        /// </summary>
        public void SetCRecordFields(IEnumerable<CRecord>? resultRecords, WorkEventType status, string? botErrorMessage)
        {
            if (resultRecords == null)
            {
                return;
            }

            var processed = resultRecords.FirstOrDefault(record => record.Key.Equals("PROCESSED"));

            if (processed is null)
            {
                return;
            }

            switch (status)
            {
                case WorkEventType.Success:
                    {
                        processed.Value = new() { Type = CRecordDataType.String, Value = true };
                        break;
                    }

                case WorkEventType.Error:
                    {
                        processed.Value = new() { Type = CRecordDataType.String, Value = false };

                        var resultEntry = resultRecords.FirstOrDefault(record => record.Key.Equals("BOT_ERRORMSG"));
                        if (resultEntry != null)
                        {
                            resultEntry.Value = new() { Type = CRecordDataType.String, Value = botErrorMessage };
                        }
                        break;
                    }
            }
        }
    }
}
