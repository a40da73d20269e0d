/*
 * Turns job instance data into what a web page shows: a completion time, a status label with error
 * messages and an output flag, a CSV export of record rows, and sorted, paged lists of instance
 * DTOs. The two status methods read the newest instance event by event time and, only when an
 * instance is not queued, call DoesAnyBotNeedAttention. That method checks the work tracker for a
 * queued copy of the instance and looks up each of its allowed bots in the database context.
 * Sorting and paging go through the same private validators, so callers can check parameters with
 * ValidatePageInfo before asking for a sorted or paged list.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.Bots;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Helpers;

public class InstanceHelper : IInstanceHelper
{
    /// <summary>
    /// Gives the queued, in-memory form of an instance, which is where the allowed bot ids for the
    /// attention check come from.
    /// </summary>
    private readonly IWorkTracker workTracker;
    /// <summary>
    /// Used only to load bots by id during the attention check.
    /// </summary>
    private readonly FoxCentralContext dbContext;

    public InstanceHelper(IWorkTracker workTracker, FoxCentralContext dbContext)
    {
        this.workTracker = workTracker ?? throw new ArgumentNullException(nameof(workTracker));
        this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
    }

    public DateTimeOffset? GetInstanceCompletedDate(JobInstance instance)
    {
        #region Sanitization
        instance = instance ?? throw new ArgumentNullException(nameof(instance));
        #endregion

        // OrderByDescending is a stable sort, so when two events share the newest time, the one
        // that comes first in the collection wins; FirstOrDefault gives null for an instance with
        // no events.
        JobInstanceEvent mostRecentEvent = instance.JobInstanceEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).FirstOrDefault()!;
        if (mostRecentEvent == null)
        {
            return null;
        }

        // Only these four event types end an instance; Started, Paused or any other latest event
        // gives null.
        if (mostRecentEvent.Status == JobInstanceEventType.Completed ||
            mostRecentEvent.Status == JobInstanceEventType.Failed ||
            mostRecentEvent.Status == JobInstanceEventType.Terminated ||
            mostRecentEvent.Status == JobInstanceEventType.Stopped)
        {
            return mostRecentEvent.FoxEvent.EventTime.ToUniversalTime();
        }
        else
        {
            return null;
        }
    }

    /// <summary>
    /// Each inner array is one CSV row and each CRecord in it is one column; fields added by a bot
    /// are dropped unless includeAddedFields is set. An empty list gives an empty string.
    /// </summary>
    public string GetCsvForCRecords(List<Integration.Models.CRecord[]> cRecords, bool includeAddedFields)
    {
        #region Sanitization
        cRecords = cRecords ?? throw new ArgumentNullException(nameof(cRecords));
        #endregion

        var csvBuilder = new System.Text.StringBuilder();

        foreach (Integration.Models.CRecord[] record in cRecords)
        {
            // The header comes only from the first row's keys, so later rows are written in their
            // own field order without being matched to the header.
            if (csvBuilder.Length == 0)
            {
                // Keys and values that contain a comma, a double quote or a line break are wrapped
                // in double quotes, and quotes already inside a field are doubled.
                string headerLineStr = string.Join(',', record.Where(cRecord => !cRecord.AddedByBot || includeAddedFields)
                                                              .Select(cRecord => EscapeCsvField(cRecord.Key)));
                csvBuilder.AppendLine(headerLineStr);
            }

            string recordLineStr = string.Join(',', record.Where(cRecord => !cRecord.AddedByBot || includeAddedFields)
                                                           .Select(cRecord => EscapeCsvField(cRecord.Value.Value)));
            csvBuilder.AppendLine(recordLineStr);
        }

        return csvBuilder.ToString();
    }

    /// <summary>
    /// Formats a value as a CSV field, quoting it when it holds a comma, quote or line break.
    /// </summary>
    private static string EscapeCsvField(object field)
    {
        // The text is only quoted when needed, for example the value a,"b" becomes "a,""b""" while
        // abc stays abc.
        string text = field.ToString()!;
        if (text.Contains(',') || text.Contains('"') || text.Contains('\n') || text.Contains('\r'))
        {
            return $"\"{text.Replace("\"", "\"\"")}\"";
        }

        return text;
    }

    public InstanceStatus GetInstanceStatus(JobInstance instance)
    {
        #region Sanitization
        instance = instance ?? throw new ArgumentNullException(nameof(instance));
        #endregion

        // All work events of all work items are gathered here, and only those with Error status
        // supply messages.
        List<WorkEvent> errorWorkEvents = instance.WorkItems.SelectMany(workItem => workItem.WorkEvents).ToList();
        List<string> errorMessages = errorWorkEvents.Where(workEvent => workEvent.Status == WorkEventType.Error).Select(workEvent => workEvent.FoxEvent.Message).ToList();
        // An instance counts as started as soon as any of its work items has an event, even before
        // any instance event exists.
        bool workHasBeenStarted = instance.WorkItems.Any(workItem => workItem.WorkEvents.Any());

        JobInstanceEvent mostRecentEvent = instance.JobInstanceEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).FirstOrDefault()!;
        // With no instance event and no work events, the error list is always empty, so a queued
        // instance never reports errors.
        if (mostRecentEvent == null && !workHasBeenStarted)
        {
            return new InstanceStatus()
            {
                Status = "Queued",
                Errors = errorMessages,
                HasOutput = false
            };
        }

        // This runs only after the queued case has returned, so queued instances need no tracker
        // or database lookup.
        bool doesAnyBotNeedAttention = DoesAnyBotNeedAttention(instance.Id);

        // Work has begun but no instance event exists yet, so the instance is shown as running
        // unless a bot needs a reset.
        if (mostRecentEvent == null)
        {
            if (doesAnyBotNeedAttention)
            {
                return new InstanceStatus()
                {
                    Status = "Needs attention",
                    Errors = errorMessages,
                    HasOutput = false,
                };
            }
            else
            {
                return new InstanceStatus()
                {
                    Status = "Running",
                    Errors = null,
                    HasOutput = false
                };
            }
        }

        switch (mostRecentEvent.Status)
        {
            // A failed instance reports the message of the failing instance event, not the
            // messages collected from work events.
            case JobInstanceEventType.Failed:
                return new InstanceStatus()
                {
                    Status = "Failed",
                    Errors = new List<string>() { mostRecentEvent.FoxEvent.Message! },
                    HasOutput = false,
                };
            case JobInstanceEventType.Started:
                if (doesAnyBotNeedAttention)
                {
                    return new InstanceStatus()
                    {
                        Status = "Needs attention",
                        Errors = errorMessages,
                        HasOutput = false,
                    };
                }
                else
                {
                    return new InstanceStatus()
                    {
                        Status = "Running",
                        Errors = null,
                        HasOutput = false
                    };
                }
            case JobInstanceEventType.Paused:
                return new InstanceStatus()
                {
                    Status = "Paused",
                    Errors = null,
                    HasOutput = false
                };
            // Terminated and Stopped both show as Terminated here, while the dataset variant
            // treats Stopped as completed.
            case JobInstanceEventType.Terminated:
            case JobInstanceEventType.Stopped:
                return new InstanceStatus()
                {
                    Status = "Terminated",
                    Errors = null,
                    HasOutput = false
                };
            case JobInstanceEventType.Completed:
                return new InstanceStatus()
                {
                    Status = "Completed",
                    Errors = null,
                    HasOutput = false
                };
            // Any other event type gives no status label but still passes on the work error
            // messages.
            default:
                return new InstanceStatus()
                {
                    Status = null,
                    Errors = errorMessages,
                    HasOutput = false
                };
        }
    }

    /// <summary>
    /// Works like GetInstanceStatus, but takes the item count and started flag from the caller and
    /// uses the instance's terminated and failed counters to decide whether output exists. It never
    /// passes on work error messages.
    /// </summary>
    public InstanceStatus GetStatusForDatasetInstance(JobInstance instance, int workItemCount, bool hasBeenStarted)
    {
        #region Sanitization
        instance = instance ?? throw new ArgumentNullException(nameof(instance));

        if (workItemCount < 0)
        {
            throw new ArgumentException("Work item count is invalid.");
        }
        #endregion

        JobInstanceEvent mostRecentEvent = instance.JobInstanceEvents.OrderByDescending(ev => ev.FoxEvent.EventTime).FirstOrDefault()!;
        // undoneCount is the number of items not terminated, never negative; for example 10 items
        // with 3 terminated gives 7, 2 items with 5 terminated gives 0, and 0 items always gives
        // 0.
        int undoneCount = 0;
        if (workItemCount > 0)
        {
            undoneCount = workItemCount - instance.TerminatedCount;
            if (undoneCount < 0)
            {
                undoneCount = 0;
            }
        }

        if (mostRecentEvent == null && !hasBeenStarted)
        {
            return new InstanceStatus()
            {
                Status = "Queued",
                Errors = null,
                HasOutput = false
            };
        }

        bool doesAnyBotNeedAttention = DoesAnyBotNeedAttention(instance.Id);

        if (mostRecentEvent == null)
        {
            if (doesAnyBotNeedAttention)
            {
                return new InstanceStatus()
                {
                    Status = "Needs attention",
                    Errors = null,
                    HasOutput = false,
                };
            }
            else
            {
                return new InstanceStatus()
                {
                    Status = "Running",
                    Errors = null,
                    HasOutput = false
                };
            }
        }

        switch (mostRecentEvent.Status)
        {
            // Even if all items were terminated, that should count as completed for a dataset
            case JobInstanceEventType.Stopped:
            case JobInstanceEventType.Completed:
                // The check is an exact match, so 4 failed of 4 gives Failed and 3 of 4 gives
                // Completed with output; with 0 items and a FailedCount of 0 it also gives Failed.
                if (instance.FailedCount == workItemCount) // This means that they all failed
                {
                    return new InstanceStatus()
                    {
                        Status = "Failed",
                        Errors = null,
                        HasOutput = false,
                    };
                }
                else
                {
                    return new InstanceStatus()
                    {
                        Status = "Completed",
                        Errors = null,
                        HasOutput = true
                    };
                }
            // A terminated dataset still has output when at least one item was not terminated, for
            // example 10 items with 3 terminated.
            case JobInstanceEventType.Terminated:
                return new InstanceStatus()
                {
                    Status = "Terminated",
                    Errors = null,
                    HasOutput = undoneCount > 0
                };
            case JobInstanceEventType.Started:
                if (doesAnyBotNeedAttention)
                {
                    return new InstanceStatus()
                    {
                        Status = "Needs attention",
                        Errors = null,
                        HasOutput = false,
                    };
                }
                else
                {
                    return new InstanceStatus()
                    {
                        Status = "Running",
                        Errors = null,
                        HasOutput = false
                    };
                }
            case JobInstanceEventType.Failed:
                return new InstanceStatus()
                {
                    Status = "Failed",
                    Errors = new List<string>() { mostRecentEvent.FoxEvent.Message! },
                    HasOutput = false,
                };
            case JobInstanceEventType.Paused:
                return new InstanceStatus()
                {
                    Status = "Paused",
                    Errors = null,
                    HasOutput = false
                };
            default:
                return new InstanceStatus()
                {
                    Status = null,
                    Errors = null,
                    HasOutput = false
                };
        }
    }

    /// <summary>
    /// Determines if at least one bot in the queued instance with the
    /// given instance id needs attention.
    /// </summary>
    /// <param name="instanceId"></param>
    /// <returns>True if a bot needs attention.</returns>
    private bool DoesAnyBotNeedAttention(int instanceId)
    {
        bool needsAttention = false;

        // An instance that the tracker does not hold never needs attention, whatever its bots'
        // state.
        QueuedJobInstance queuedInstance = workTracker.TryGetJobInstanceById(instanceId);
        if (queuedInstance != null)
        {
            // Check if any of the bots need attention
            List<int> allowedBots = queuedInstance.AllowedBots.ToList();
            for (int i = 0; i < allowedBots.Count; i++)
            {
                // Each allowed bot is loaded by its own query, and a bot id that is not found is
                // skipped rather than counted.
                Bot bot = this.dbContext.Bots.FirstOrDefault(new BotHasIdSpecification(allowedBots[i]))!;
                if (bot != null && bot.ResetRequired)
                {
                    needsAttention = true;
                    // The loop stops at the first bot that needs a reset, so later bots are not
                    // queried.
                    break;
                }
            }
        }

        return needsAttention;
    }

    public bool ValidatePageInfo(InstancePageDto instancePageDto)
    {
        #region Sanitization
        // A null DTO is reported as invalid instead of throwing, unlike the other public methods.
        if (instancePageDto == null)
        {
            return false;
        }
        #endregion

        return ValidateSortParams(instancePageDto.SortDirection, instancePageDto.SortField);
    }

    /// <summary>
    /// Validates the given sort params for getting instance page of data.
    /// </summary>
    /// <param name="sortDirection"></param>
    /// <param name="sortField"></param>
    /// <returns>True if the params are valid.</returns>
    private bool ValidateSortParams(string? sortDirection, string? sortField)
    {
        if (string.IsNullOrWhiteSpace(sortDirection))
        {
            return false;
        }

        // The match is exact and case-sensitive, so "ASC" or " asc" is rejected.
        if (sortDirection != "asc" && sortDirection != "desc")
        {
            return false;
        }

        if (string.IsNullOrWhiteSpace(sortField))
        {
            return false;
        }

        // These four names are the only fields GetSortedInstanceDtoList can sort by.
        if (sortField != "name" &&
            sortField != "status" &&
            sortField != "dateInitiated" &&
            sortField != "dateCompleted")
        {
            return false;
        }

        return true;
    }

    public IList<InstanceDto> GetSortedInstanceDtoList(IList<InstanceDto> instanceDtos, string sortDirection, string sortField)
    {
        #region Sanitization
        instanceDtos = instanceDtos ?? throw new ArgumentNullException(nameof(instanceDtos));

        // Because the parameters are checked first, sortField always matches one of the four named
        // cases below, and any direction other than "asc" is "desc".
        if (!ValidateSortParams(sortDirection, sortField))
        {
            throw new ArgumentException("Sort direction or field is invalid.");
        }
        #endregion

        if (sortDirection == "asc")
        {
            switch (sortField)
            {
                case "name":
                    // Each branch builds a new list, so the caller's list is left in its original
                    // order; stable ordering keeps equal keys in their input order.
                    instanceDtos = instanceDtos.OrderBy(wi => wi.Name).ToList();
                    break;
                case "status":
                    instanceDtos = instanceDtos.OrderBy(wi => wi.Status).ToList(); 
                    break;
                case "dateInitiated":
                    instanceDtos = instanceDtos.OrderBy(wi => wi.DateInitiated).ToList();
                    break;
                case "dateCompleted":
                    instanceDtos = instanceDtos.OrderBy(wi => wi.DateCompleted).ToList();
                    break;
                default:
                    instanceDtos = instanceDtos.OrderBy(wi => wi.Name).ToList();
                    break;
            }
        }
        else
        {
            switch (sortField)
            {
                case "name":
                    instanceDtos = instanceDtos.OrderByDescending(wi => wi.Name).ToList();
                    break;
                case "status":
                    instanceDtos = instanceDtos.OrderByDescending(wi => wi.Status).ToList(); 
                    break;
                case "dateInitiated":
                    instanceDtos = instanceDtos.OrderByDescending(wi => wi.DateInitiated).ToList();
                    break;
                case "dateCompleted":
                    instanceDtos = instanceDtos.OrderByDescending(wi => wi.DateCompleted).ToList();
                    break;
                default:
                    instanceDtos = instanceDtos.OrderByDescending(wi => wi.Name).ToList();
                    break;
            }
        }

        return instanceDtos;
    }

    public IList<InstanceDto> GetPagesOfInstanceDtos(IList<InstanceDto> instanceDtos, int page, int pageSize, bool getOnlyCurrentPage)
    {
        #region Sanitization
        instanceDtos = instanceDtos ?? throw new ArgumentNullException(nameof(instanceDtos));

        // An empty list is returned as is before the page size is checked, so an empty list with a
        // page size of 0 does not throw.
        if (!instanceDtos.Any())
        {
            return instanceDtos;
        }
        else if (pageSize <= 0)
        {
            throw new ArgumentException("Page size is invalid.");
        }

        // The page count rounds up, for example 25 items with a page size of 10 gives 3 pages.
        int pageCount = (int)Math.Ceiling((double)instanceDtos.Count / pageSize);
        if (!ValidatePageParams(page, pageSize, pageCount, getOnlyCurrentPage))
        {
            throw new ArgumentException("Page or page size is invalid.");
        }
        #endregion

        if (getOnlyCurrentPage)
        {
            // Pages start at 1; page 3 of the 25 items skips 20 and returns the last 5.
            return instanceDtos.Skip((page - 1) * pageSize).Take(pageSize).ToList();
        }
        else
        {
            // Returns every page up to and including the requested one, for example page 2 gives
            // the first 20 items; a page past the end just returns the whole list.
            return instanceDtos.Take(page * pageSize).ToList();
        }
    }

    /// <summary>
    /// For getting pages of instance dtos, validates the parameters for pagination.
    /// </summary>
    /// <param name="page"></param>
    /// <param name="pageSize"></param>
    /// <param name="pageCount"></param>
    /// <param name="getOnlyCurrentPage"></param>
    /// <returns>True if the parameters are valid.</returns>
    private bool ValidatePageParams(int page, int pageSize, int pageCount, bool getOnlyCurrentPage)
    {
        if (page <= 0 || pageSize <= 0 || pageCount <= 0)
        {
            return false;
        }

        // Only a single-page request must stay within the page count, while a cumulative request
        // may ask for any positive page.
        if (getOnlyCurrentPage && page > pageCount)
        {
            return false;
        }

        return true;
    }
}
