/*
 * Keeps an in-memory, insertion-ordered list of job instances and tracks, for each one, which bots
 * may join, which bots are active, the work item ids that are queued, active, finished or
 * canceled, and a per-bot stack of status tags the bot is expected to report next. A bot finds an
 * instance through GetNextJobInstanceForBot and joins through AssignBotToJobInstance, which pushes
 * the pre-task and post-task tags. Once TryUpdateBotStatus sets the bot to PreTaskCompleted,
 * TryAssignNextWorkToBot dequeues work and pushes that item's tags. The tag check methods pop and
 * peek those tags. Stop, continue, post-task completion and bot removal all call
 * TryCompleteJobInstance, which drops an instance from the list once nothing is left on it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FoxCentral.Integration.Models;
using FoxCentral.Integration.Models.Constants;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Models;
using Microsoft.Extensions.Logging;

namespace FoxCentral.Web.BackgroundServices;

public class WorkTracker : IWorkTracker
{
    private readonly ILogger<WorkTracker> logger;

    /// <summary>
    /// Shared state for every method here. Order is insertion order, so GetNextJobInstanceForBot
    /// prefers the oldest eligible instance. TrackJobInstance rejects a second entry with the same
    /// JobInstanceId.
    /// </summary>
    public LinkedList<QueuedJobInstance> QueuedJobInstances { get; set; } =
        new LinkedList<QueuedJobInstance>();

    public WorkTracker(ILoggerFactory loggerFactory)
    {
        logger = loggerFactory.CreateLogger<WorkTracker>();
    }

    public void TrackJobInstance(QueuedJobInstance queuedJobInstance)
    {
        logger.LogInformation($"Work tracker is now tracking job instance {queuedJobInstance.JobInstanceId}");
        
        // Linear scan by id. The information log above is written even when this check then
        // throws.
        if (QueuedJobInstances.Any(jobInstance => jobInstance.JobInstanceId == queuedJobInstance.JobInstanceId))
        {
            throw new InvalidOperationException($"Job instance {queuedJobInstance.JobInstanceId} already exists in the queue and cannot be" +
                                                " added a second time.");
        }
        
        QueuedJobInstances.AddLast(queuedJobInstance);
    }

    public bool BotIsAssigned(int botId)
    {
        // True if the bot is active in any tracked instance, whatever that instance's status;
        // being only in AllowedBots does not count.
        return QueuedJobInstances.SelectMany(queuedInstances => queuedInstances.ActiveBots)
            .Select(botData => botData.BotId).Contains(botId);
    }

    public QueuedJobInstanceStatus GetJobInstanceStatus(int jobInstanceId)
    {
        var jobInstance = QueuedJobInstances.FirstOrDefault(
            jobInstance => jobInstance.JobInstanceId == jobInstanceId
        );

        // An id that is not tracked, because it was completed, stopped, canceled or never added,
        // is reported as Terminated.
        if (jobInstance == null)
        {
            return QueuedJobInstanceStatus.Terminated;
        }

        return jobInstance.Status;
    }

    public QueuedJobInstance GetNextJobInstanceForBot(int botId)
    {
        // Returns the first instance in list order that allows the bot and passes
        // EnsureJobInstanceState, or null when none does.
        return QueuedJobInstances.FirstOrDefault(
            jobInstance => jobInstance.AllowedBots.Contains(botId) && EnsureJobInstanceState(jobInstance)
        );
    }

    public bool EnsureJobInstanceState(int jobInstanceId)
    {
        // An untracked id gives a null instance, which the private overload turns into false.
        return EnsureJobInstanceState(TryGetJobInstanceById(jobInstanceId));
    }

    public IEnumerable<ActiveBotDto> GetActiveBots(int jobInstanceId)
    {
        var jobInstance = TryGetJobInstanceById(jobInstanceId);
        if (jobInstance == null)
        {
            return new List<ActiveBotDto>();
        }

        return GetActiveBots(jobInstance);
    }
    
    public IEnumerable<ActiveBotDto> GetActiveBots(QueuedJobInstance jobInstance)
    {
        // This query is deferred, so it is evaluated again for each bot in the loop below and
        // reads the work item state at that moment.
        var activeWorkItems = jobInstance.WorkItems.Values.Where(
            workItem => jobInstance.ActiveWorkItems.Contains(workItem.WorkItemId)
        );

        foreach (var bot in jobInstance.ActiveBots)
        {
            // A bot with no active item gets a null WorkItemId. If several active items name the
            // same bot, the first in dictionary order is used.
            var workingOn = activeWorkItems.FirstOrDefault(x => x.AssignedToBot == bot.BotId);
            // The method is an iterator, so nothing is read until the caller enumerates the
            // result.
            yield return new ActiveBotDto()
            {
                BotId = bot.BotId,
                WorkItemId = workingOn?.WorkItemId
            };
        }
    }
    
    public void AssignBotToJobInstance(int jobInstanceId, int botId)
    {
        logger.LogInformation($"Assigning bot {botId} to job instance {jobInstanceId}");

        var jobInstance = TryGetJobInstanceById(jobInstanceId);
        if (jobInstance == null) // This instance has been paused or completed since the bot started loading in the UI
        {
            logger.LogInformation($"Job instance {jobInstanceId} is no longer being tracked. It may have been finished prematurely " +
                                  $"or simply completed since bot {botId} was last connected");
            return;
        }

        // An instance being tracked is not enough; the bot must also be in AllowedBots, otherwise
        // this throws.
        if (!jobInstance.AllowedBots.Contains(botId))
        {
            throw new InvalidOperationException($"Bot {botId} is not allowed to be assigned to Job Instance {jobInstanceId}");
        }

        var botData = jobInstance.ActiveBots.FirstOrDefault(bot => bot.BotId == botId);
        // Assigning twice is a no-op, so each bot has at most one entry per instance.
        // GetInternalBotStatus relies on this when it calls Single.
        if (botData != null)
        {
            logger.LogInformation($"Bot {botId} is already assigned to job instance {jobInstanceId}. No action taken.");

            return;
        }

        // A stack pops in reverse push order, so for instance 42 the bot must report "42PreT-S",
        // then "42PreT-C", and later "42Post-S", then "42Post-C". Work item tags pushed later sit
        // above the two post-task tags.
        var jobPreStatusTagList = new Stack<string>();
        jobPreStatusTagList.Push($"{jobInstanceId}{"Post-C"}");
        jobPreStatusTagList.Push($"{jobInstanceId}{"Post-S"}");
        jobPreStatusTagList.Push($"{jobInstanceId}{"PreT-C"}");
        jobPreStatusTagList.Push($"{jobInstanceId}{"PreT-S"}");

        var jobInstanceBotData = new JobInstanceBotData()
        {
            BotId = botId,
            Status = JobInstanceBotStatus.Assigned,
            StatusTags = jobPreStatusTagList,
            StateLastModified = DateTimeOffset.Now
        };

        jobInstance.ActiveBots.Add(jobInstanceBotData);
    }

    public bool IsJobInstanceTracked(int jobInstanceId)
    {
        var jobInstance = QueuedJobInstances
            .FirstOrDefault(jobInstance => jobInstance.JobInstanceId == jobInstanceId);

        return jobInstance != null;
    }

    public void TryUpdateBotStatus(int jobInstanceId, int botId, JobInstanceBotStatus status)
    {
        var jobInstance = TryGetJobInstanceById(jobInstanceId);
        // An unknown instance or bot is ignored silently; no exception and no log entry.
        var bot = jobInstance?.ActiveBots.FirstOrDefault(bot => bot.BotId == botId);

        if (bot != null)
        {
            bot.Status = status;
            bot.StateLastModified = DateTimeOffset.Now;
        }
    }
    
    public JobInstanceWorkItemData TryAssignNextWorkToBot(int jobInstanceId, int botId)
    {
        // Unlike the Try methods, this throws InvalidOperationException when the instance is not
        // tracked.
        var jobInstance = GetJobInstanceById(jobInstanceId);
        
        var botData = jobInstance.ActiveBots.FirstOrDefault(bot => bot.BotId == botId);
        if (botData == null)
        {
            throw new InvalidOperationException($"Bot {botId} is not currently assigned to job instance {jobInstanceId}" +
                                                " and cannot be set work from it");
        }

        // Work is handed out only after the bot's status has been moved to PreTaskCompleted,
        // normally through TryUpdateBotStatus.
        if (botData.Status != JobInstanceBotStatus.PreTaskCompleted)
        {
            logger.LogError($"Bot {botId} has does not have the appropriate pre/post task state for" +
                            $" job instance {jobInstanceId}. Expected state: PreTaskCompleted. Actual State: {botData.Status.ToString()}.");
            
            throw new InvalidOperationException($"Bot {botId} has does not have the appropriate pre/post task state for" +
                                                $" job instance {jobInstanceId}. Expected state: PreTaskCompleted. Actual State: {botData.Status.ToString()}.");
        }

        // An empty queue returns null and leaves the instance status unchanged.
        if (!jobInstance.QueuedWorkItems.Any())
        {
            logger.LogInformation($"Trying to assign the next work on job instance {jobInstanceId} to bot {botId}, but no additional work was found");
            return null;
        }

        // The first successful assignment moves a Queued instance to Running, and that status is
        // then kept.
        jobInstance.Status = QueuedJobInstanceStatus.Running;
        return AssignNextWorkInQueue(jobInstance, botId);
    }
    
    public int ActiveJobInstanceCount()
    {
        // Counts every tracked instance, including paused and queued ones.
        return QueuedJobInstances.Count();
    }

    public bool TryCompleteWorkItem(int jobInstanceId, int workItemId)
    {
        var jobInstance = TryGetJobInstanceById(jobInstanceId);
        if (jobInstance == null)
        {
            return false;
        }

        // Remove fails for an id that is not active, such as a repeated completion or an item
        // canceled by CancelJobInstance, so each item is moved to finished at most once.
        if (!jobInstance.ActiveWorkItems.Remove(workItemId))
        {
            return false;
        }
        
        jobInstance.FinishedWorkItems.Add(workItemId);

        // Only refreshes the assigned bot's timestamp. Neither the status tags nor the job
        // instance's completion are touched here.
        if (jobInstance.WorkItems.TryGetValue(workItemId, out var workItemDto))
        {
            var botData = jobInstance.ActiveBots.FirstOrDefault(
                bot => bot.BotId == workItemDto.AssignedToBot
            );
                
            botData?.UpdateLastModified();
            
        }

        return true;
    }

    public void PauseJobInstance(int jobInstanceId)
    {
        var jobInstance = GetJobInstanceById(jobInstanceId);
        
        // A Paused status makes EnsureJobInstanceState false, so GetNextJobInstanceForBot stops
        // offering this instance.
        jobInstance.Status = QueuedJobInstanceStatus.Paused;
        jobInstance.ActiveBots.ForEach(botDto => botDto.UpdateLastModified());
    }
    
    public QueuedJobInstance StopJobInstance(int jobInstanceId)
    {
        var jobInstance = TryGetJobInstanceById(jobInstanceId);
        if (jobInstance == null)
        {
            return null;
        }

        // Queued items become canceled, but active items keep running. For example, with queued
        // items 5 and 6, both are canceled, TryCompleteJobInstance then fails, and the instance is
        // removed with status Stopped.
        jobInstance.Status = QueuedJobInstanceStatus.Stopped;
        
        jobInstance.CanceledWorkItems.AddRange(jobInstance.QueuedWorkItems);
        jobInstance.QueuedWorkItems = new Queue<int>();

        RemovePostTaskBots(jobInstance);
        // Either branch leaves the instance untracked. When nothing was queued or canceled and no
        // bots remain, it ends as Completed instead of Stopped.
        if (!TryCompleteJobInstance(jobInstance))
        {
            QueuedJobInstances.Remove(jobInstance);
        }

        return jobInstance;
    }
    
    public QueuedJobInstance CancelJobInstance(int jobInstanceId)
    {
        var jobInstance = TryGetJobInstanceById(jobInstanceId);
        if (jobInstance == null)
        {
            return null;
        }
        
        // Cancels queued and active items alike and drops the instance from tracking at once. Its
        // ActiveBots stay on the returned object.
        jobInstance.Status = QueuedJobInstanceStatus.Terminated;
        jobInstance.CanceledWorkItems.AddRange(jobInstance.QueuedWorkItems);
        jobInstance.QueuedWorkItems = new Queue<int>();
        jobInstance.CanceledWorkItems.AddRange(jobInstance.ActiveWorkItems);
        jobInstance.ActiveWorkItems = new List<int>();
        QueuedJobInstances.Remove(jobInstance);

        return jobInstance;
    }
    
    public QueuedJobInstanceStatus ContinueJobInstance(int jobInstanceId)
    {
        var jobInstance = GetJobInstanceById(jobInstanceId);

        // Running if any work has started or finished, otherwise Queued. TryCompleteJobInstance
        // below may still change this to Completed.
        if (jobInstance.ActiveWorkItems.Any() || jobInstance.FinishedWorkItems.Any())
        {
            jobInstance.Status = QueuedJobInstanceStatus.Running;
        }
        else
        {
            jobInstance.Status = QueuedJobInstanceStatus.Queued;
        }
        
        RemovePostTaskBots(jobInstance);
        jobInstance.ActiveBots.ForEach(bot => bot.UpdateLastModified());
        TryCompleteJobInstance(jobInstance);

        return jobInstance.Status;
    }
    
    public QueuedJobInstanceStatus CompleteJobInstancePostTask(int jobInstanceId, int botId)
    {
        var jobInstance = GetJobInstanceById(jobInstanceId);
        // The bot must already be active on this instance. Find returns null otherwise, and the
        // next line would then throw.
        var bot = jobInstance.ActiveBots.Find(
            bot => bot.BotId == botId
        );

        bot.Status = JobInstanceBotStatus.PostTaskCompleted;

        // post task bots will be cleaned out when job instance is either paused or completed
        if (jobInstance.Status != QueuedJobInstanceStatus.Paused)
        {
            // Outside Paused, the bot leaves immediately, and the returned status is Completed if
            // that bot was the last thing holding the instance open.
            jobInstance.ActiveBots.Remove(bot);
            TryCompleteJobInstance(jobInstance);
        }

        logger.LogInformation($"Completing post task in work tracker for job instance {jobInstanceId}. Job instance " +
                              $"status is {jobInstance.Status}");
        
        return jobInstance.Status;
    }

    public bool IsReportedStatusTagExpectedForBot(int botId, string statusTag, int jobInstanceId)
    {
        var jobInstance = GetJobInstanceById(jobInstanceId);
        // Peek only reads the top tag. A bot that is not active yields null, which fails to match
        // any non-null tag, and an empty stack makes Peek throw.
        var jobInstanceStatus = jobInstance.ActiveBots.FirstOrDefault(x => x.BotId == botId)?.StatusTags.Peek();

        return statusTag == jobInstanceStatus;
    }

    public bool CheckStatusTagOnCompletedItem(int botId, string statusTag, string newStatus, int jobInstanceId)
    {
        var jobInstance = GetJobInstanceById(jobInstanceId);
        // Pop consumes the top tag even when it does not match. For item 7, a stack topped
        // "7WI-S", "7WI-C" with statusTag "7WI-S" and newStatus "7WI-C" pops the first tag and
        // peeks the second, giving true. On a mismatch, && skips the peek.
        var jobInstanceStatus = jobInstance.ActiveBots.FirstOrDefault(x => x.BotId == botId)?.StatusTags.Pop();

        return statusTag == jobInstanceStatus
            && IsReportedStatusTagExpectedForBot(botId, newStatus, jobInstanceId);
    }

    public int GetBotActiveJobInstanceId(int botId)
    {
        var jobInstance = TryGetJobInstanceForBot(botId);
        // 0 stands for "not active anywhere". TryGetJobInstanceForBot throws if the bot is active
        // in more than one instance.
        return jobInstance?.JobInstanceId ?? 0;
    }
    
    public List<QueuedJobInstance> GetBotAllowedJobInstances(int botId)
    {
        // Lists instances the bot is allowed on, whether or not it is active on them.
        return QueuedJobInstances.Where(
                jobInstance => jobInstance.AllowedBots.Any(id => id == botId)
            )
            .ToList();
    }

    public void RemoveBotCurrentTag(int botId, int jobInstanceId)
    {
        var jobInstance = GetJobInstanceById(jobInstanceId);
        
        try
        {
            // Pop on an empty stack throws InvalidOperationException, which is logged as a warning
            // instead. A bot that is not active is skipped by the null-conditional.
            jobInstance.ActiveBots.FirstOrDefault(x => x.BotId == botId)?.StatusTags.Pop();
        }
        catch (InvalidOperationException)
        {
            logger.LogWarning($"Bot {botId} has an empty status");
        }
    }

    public void RemoveBotFromJobInstance(int botId, int jobInstanceId)
    {
        var jobInstance = GetJobInstanceById(jobInstanceId);
        var botToRemove = jobInstance.ActiveBots.FirstOrDefault(x => x.BotId == botId);

        if (botToRemove != null)
        {
            jobInstance.ActiveBots.Remove(botToRemove);
            TryCompleteJobInstance(jobInstance);
        }
    }

    public bool TryRemoveBotFromJobInstanceAllowedBots(int botId, int jobInstanceId)
    {
        var jobInstance = TryGetJobInstanceById(jobInstanceId);

        if (jobInstance == null)
        {
            // The job instance has either already been completed or has otherwise been forced to terminate
            return false;
        }

        // The result of this removal is ignored, so true means only that the instance is still
        // tracked. The bot also stays in ActiveBots if it is there.
        jobInstance.AllowedBots.Remove(botId);
        return true;
    }

    public BotStatusUpdate GetInternalBotStatus(int botId)
    {
        logger.LogInformation($"Checking local working state for bot {botId}");
        
        var botStatus = new BotStatusUpdate()
        {
            UpdateRequest = new StatusUpdateRequest()
        };
        
        // SingleOrDefault throws if the bot is active in more than one instance. A bot with no
        // instance gets NotValid and an empty UpdateRequest.
        var jobInstance = QueuedJobInstances.SingleOrDefault(ji => ji.ActiveBots.Any(bot => bot.BotId == botId));
        if (jobInstance == null)
        {
            botStatus.Status = BotProcessingStatus.NotValid;
            return botStatus;
        }

        botStatus.JobInstanceId = jobInstance.JobInstanceId;

        // The first active item assigned to this bot, or 0 when the bot is between items.
        var workingOn = jobInstance.WorkItems.Where(
            wi => jobInstance.ActiveWorkItems.Contains(wi.Key)
        ).Select(wi => wi.Value).FirstOrDefault(wi => wi.AssignedToBot == botId);

        botStatus.WorkItemId = workingOn?.WorkItemId ?? 0;

        var botInstance = jobInstance.ActiveBots.Single(bot => bot.BotId == botId);

        botStatus.UpdateRequest = new StatusUpdateRequest
        {
            RequestTime = botInstance.StateLastModified
        };

        // Precedence: a paused instance always reports Inactive. PreTaskStarted and
        // PostTaskStarted map to their phases, and every other bot status, including Assigned and
        // PreTaskCompleted, reports Active.
        if (jobInstance.Status == QueuedJobInstanceStatus.Paused)
        {
            botStatus.Status = BotProcessingStatus.Inactive;
            return botStatus;
        }

        if (botInstance.Status == JobInstanceBotStatus.PreTaskStarted)
        {
            botStatus.Status = BotProcessingStatus.PreTask;
            return botStatus;
        }

        if (botInstance.Status == JobInstanceBotStatus.PostTaskStarted)
        {
            botStatus.Status = BotProcessingStatus.PostTask;
            return botStatus;
        }

        botStatus.Status = BotProcessingStatus.Active;
        return botStatus;
    }

    /// <summary>
    /// Decides whether an instance can take another bot: it must be tracked, not paused, stopped or
    /// terminated, and still have queued work.
    /// </summary>
    private bool EnsureJobInstanceState(QueuedJobInstance jobInstance)
    {
        if (jobInstance == null)
        {
            return false;
        }

        // If the job has already completed or otherwise beyond active processing, there's no need to move forward
        if (jobInstance.Status == QueuedJobInstanceStatus.Paused
            || jobInstance.Status == QueuedJobInstanceStatus.Stopped
            || jobInstance.Status == QueuedJobInstanceStatus.Terminated)
        {
            return false;
        }

        if (!jobInstance.QueuedWorkItems.Any())
        {
            return false;
        }

        // A non-parallel instance takes one bot at a time; any active bot blocks it, even one only
        // finishing its post task.
        if (!jobInstance.IsParallel && jobInstance.ActiveBots.Any())
        {
            return false;
        }

        return true;
    }

    private QueuedJobInstance TryGetJobInstanceForBot(int botId)
    {
        // SingleOrDefault assumes a bot is active in at most one instance and throws otherwise.
        return QueuedJobInstances.SingleOrDefault(
            jobInstance => jobInstance.ActiveBots.Select(bot => bot.BotId).Any(id => id == botId)
        );
    }

    private void RemovePostTaskBots(QueuedJobInstance jobInstance)
    {
        // The Count is read again on each pass because removals shrink the list.
        for (int i = 0; i < jobInstance.ActiveBots.Count(); i++)
        {
            var bot = jobInstance.ActiveBots[i];
            if (bot.Status == JobInstanceBotStatus.PostTaskCompleted)
            {
                jobInstance.ActiveBots.Remove(bot);
                // Stepping back keeps the element that shifted into slot i from being skipped. For
                // example, with two finished bots A and B, removing A at i = 0 moves B to 0, and
                // the decrement makes the next pass check index 0 again.
                i--;
            }
        }
    }

    private bool TryCompleteJobInstance(QueuedJobInstance jobInstance)
    {
        // Completes only when no bots remain, nothing is queued, and nothing was ever canceled.
        // ActiveWorkItems is not part of the check, and an instance with any canceled item never
        // completes here.
        if (!jobInstance.ActiveBots.Any()
            && !jobInstance.QueuedWorkItems.Any()
            && !jobInstance.CanceledWorkItems.Any())
        {
            jobInstance.Status = QueuedJobInstanceStatus.Completed;
            QueuedJobInstances.Remove(jobInstance);

            logger.LogInformation($"Completed job instance {jobInstance.JobInstanceId}");
            return true;
        }

        return false;
    }

    private QueuedJobInstance GetJobInstanceById(int jobInstanceId)
    {
        // First throws InvalidOperationException for an untracked id. Methods that use this
        // require the instance to exist.
        return QueuedJobInstances.First(jobInstance => jobInstance.JobInstanceId == jobInstanceId);
    }

    public QueuedJobInstance TryGetJobInstanceById(int jobInstanceId)
    {
        return QueuedJobInstances.FirstOrDefault(jobInstance => jobInstance.JobInstanceId == jobInstanceId);
    }
    
    private JobInstanceWorkItemData AssignNextWorkInQueue(QueuedJobInstance jobInstance, int botId)
    {
        // Dequeue throws on an empty queue, which is why TryAssignNextWorkToBot checks
        // QueuedWorkItems first.
        var workItemId = jobInstance.QueuedWorkItems.Dequeue();
        
        jobInstance.ActiveWorkItems.Add(workItemId);
        // Every queued id must have an entry in WorkItems, or the indexer throws
        // KeyNotFoundException.
        jobInstance.WorkItems[workItemId].AssignedToBot = botId;
        jobInstance.WorkItems[workItemId].TimeAssigned = DateTime.Now.Ticks;
        
        var botData = jobInstance.ActiveBots.FirstOrDefault(x => x.BotId == botId);

        if (botData != null)
        {
            // WI-C is pushed first so WI-S ends on top. For item 7, the bot must report "7WI-S"
            // and then "7WI-C" before the post-task tags below them come up.
            botData.StatusTags.Push($"{workItemId}{"WI-C"}");
            botData.StatusTags.Push($"{workItemId}{"WI-S"}");

            botData.UpdateLastModified();
        }

        logger.LogInformation($"Trying to assign the next work on job instance {jobInstance.JobInstanceId} to bot {botId}, assigning {workItemId}");
        return jobInstance.WorkItems[workItemId];
    }

    public bool RemoveBotAndTryCompleteJobInstanceForWhenWorkItemFailed(int botId, int jobInstanceId)
    {
        var jobInstance = GetJobInstanceById(jobInstanceId);
        var botToRemove = jobInstance.ActiveBots.FirstOrDefault(x => x.BotId == botId);

        if (botToRemove != null)
        {
            jobInstance.ActiveBots.Remove(botToRemove);
            // Same steps as RemoveBotFromJobInstance, but the caller learns whether the instance
            // was completed and removed.
            return TryCompleteJobInstance(jobInstance);
        }

        return false;
    }

    public List<int> GetActiveInstancesForJob(int jobId)
    {
        // Includes tracked instances of the job in any status, paused and
        // stopped-but-not-yet-removed alike.
        return QueuedJobInstances.Where(jobInstance => jobInstance.JobId == jobId)
            .Select(jobInstance => jobInstance.JobInstanceId)
            .ToList();
    }

    public IEnumerable<int> GetRunningBotIds()
    {
        // Deferred query over the live list. A bot active in several instances appears once per
        // instance.
        return QueuedJobInstances.SelectMany(queuedInstances => queuedInstances.ActiveBots)
            .Select(botData => botData.BotId);
    }
}
