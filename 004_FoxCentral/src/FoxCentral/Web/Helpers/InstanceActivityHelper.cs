/*
 * Turns a work item's event history into a display status, failure message and UTC start and end
 * times, and sorts and pages lists of instance activity DTOs for a paged view. GetWorkItemData
 * orders the events newest first. The newest event decides the status, and the oldest supplies the
 * start time. ValidateInstanceActivityPageInfo and GetSortedInstanceActivityDtoList both go
 * through ValidateSortParams, so they accept the same six sort fields and the two directions "asc"
 * and "desc". GetPagesOfInstanceActivityDtos derives the page count from the list length and
 * checks it with ValidatePageParams before slicing. The class holds no fields, so nothing is
 * carried between calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Helpers
{
    /// <summary>
    /// An implementation of the IInstanceActivityHelper.
    /// 
    /// This implementation contains helper methods related to the InstanceActivity item.
    /// </summary>
    public class InstanceActivityHelper : IInstanceActivityHelper
    {
        /// <summary>
        /// Implemented from the IInstanceActivityHelper.
        /// 
        /// Gets the WorkItemData which contains the derived WorkItem status, message, dateInitiated, and dateCompleted
        /// for building an InstanceActivity.
        /// </summary>
        /// <exception cref="ArgumentNullException">
        /// If the workItemWithEvents is null.
        /// </exception>
        /// <exception cref="ArgumentException">
        /// If the instanceStatus is empty.
        /// </exception>
        public InstanceActivityWorkItemData GetWorkItemData(FoxCentral.Domain.WorkItem workItemWithEvents, string instanceStatus)
        {
            // The status is checked before the work item, so a call with both arguments bad throws
            // ArgumentException for instanceStatus rather than ArgumentNullException.
            if (string.IsNullOrWhiteSpace(instanceStatus))
            {
                throw new ArgumentException("'instanceStatus' cannot be null or empty", "instanceStatus");
            }

            workItemWithEvents = workItemWithEvents ?? throw new ArgumentNullException(nameof(workItemWithEvents));

            // With no events, the result comes only from instanceStatus. "Paused" and "Terminated"
            // pass through, and any other text, including "paused" in lowercase, gives "Queued"
            // with no message or dates, because the comparisons are exact.
            if (workItemWithEvents.WorkEvents == null || !workItemWithEvents.WorkEvents.Any())
            {
                if (instanceStatus == "Paused")
                {
                    return new InstanceActivityWorkItemData
                    {
                        Status = "Paused",
                        Message = null,
                        DateInitiated = null,
                        DateCompleted = null,
                    };
                }
                if (instanceStatus == "Terminated")
                {
                    return new InstanceActivityWorkItemData
                    {
                        Status = "Terminated",
                        Message = null,
                        DateInitiated = null,
                        DateCompleted = null,
                    };
                }

                return new InstanceActivityWorkItemData
                {
                    Status = "Queued",
                    Message = null,
                    DateInitiated = null,
                    DateCompleted = null,
                };
            }

            // The key is a nullable time, and nulls sort lowest, so events without a FoxEvent end
            // up last and are treated as the oldest. Ties keep their list order. The query is lazy
            // and is re-evaluated on each use below.
            var workEvents = workItemWithEvents.WorkEvents.ToList().OrderByDescending(ev => ev.FoxEvent?.EventTime);

            // A Failure anywhere in the history marks the item as ended with an error, even if
            // other events came after it.
            var terminatedWorkEvents = workEvents.Where(we => we.Status == FoxCentral.Domain.WorkEventType.Failure);
            var terminatedWithError = terminatedWorkEvents != null && terminatedWorkEvents.Any();

            // Because the order is newest first, LastOrDefault yields the oldest event (the start)
            // and FirstOrDefault the newest (the current state). For example, Start 10:00, Suspend
            // 10:05 and Resume 10:07 give firstEvent Start and currentEvent Resume, so the result
            // is Running with DateInitiated 10:00 in UTC.
            var firstEvent = workEvents.LastOrDefault();
            var currentEvent = workEvents.FirstOrDefault();

            string message = null;
            if (terminatedWithError)
            {
                // The failures are re-sorted so that the newest one supplies the message. If its
                // FoxEvent is null, message stays null, and message is set nowhere else.
                var mostRecentEvent = terminatedWorkEvents.OrderByDescending(ev => ev.FoxEvent?.EventTime).FirstOrDefault();
                message = mostRecentEvent.FoxEvent?.Message;
            }

            // Only the newest event picks the branch. The failure message is carried only into the
            // Failed and Terminated results.
            switch (currentEvent.Status)
            {
                // Completed gets both dates: the oldest event's time as the start and the newest
                // as the end. ToUniversalTime treats a DateTime of Unspecified kind as local time
                // when converting.
                case FoxCentral.Domain.WorkEventType.Success:
                    return new InstanceActivityWorkItemData
                    {
                        Status = "Completed",
                        Message = null,
                        DateInitiated = firstEvent.FoxEvent?.EventTime.ToUniversalTime(),
                        DateCompleted = currentEvent.FoxEvent?.EventTime.ToUniversalTime(),
                    };
                // A suspended item has started but not finished, so only DateInitiated is set.
                case FoxCentral.Domain.WorkEventType.Suspend:
                    return new InstanceActivityWorkItemData
                    {
                        Status = "Paused",
                        Message = null,
                        DateInitiated = firstEvent.FoxEvent?.EventTime.ToUniversalTime(),
                        DateCompleted = null,
                    };
                // Start and Resume both mean work is under way, so both give Running with no
                // completion time.
                case FoxCentral.Domain.WorkEventType.Start:
                case FoxCentral.Domain.WorkEventType.Resume:
                    return new InstanceActivityWorkItemData
                    {
                        Status = "Running",
                        Message = null,
                        DateInitiated = firstEvent.FoxEvent?.EventTime.ToUniversalTime(),
                        DateCompleted = null,
                    };
                // A terminate that follows any earlier failure is reported as Failed, with the
                // latest failure's message. Without a failure the result is Terminated, and
                // message is then always null.
                case FoxCentral.Domain.WorkEventType.Terminate:
                    if (terminatedWithError)
                    {
                        return new InstanceActivityWorkItemData
                        {
                            Status = "Failed",
                            Message = message,
                            DateInitiated = firstEvent.FoxEvent?.EventTime.ToUniversalTime(),
                            DateCompleted = currentEvent.FoxEvent?.EventTime.ToUniversalTime(),
                        };
                    }
                    else
                    {
                        return new InstanceActivityWorkItemData
                        {
                            Status = "Terminated",
                            Message = message,
                            DateInitiated = firstEvent.FoxEvent?.EventTime.ToUniversalTime(),
                            DateCompleted = currentEvent.FoxEvent?.EventTime.ToUniversalTime(),
                        };
                    }
                // When a failure is the newest event, the result is Failed with the message, but
                // DateCompleted stays null, unlike the Failed result from the Terminate branch.
                case FoxCentral.Domain.WorkEventType.Failure:
                    return new InstanceActivityWorkItemData
                    {
                        Status = "Failed",
                        Message = message,
                        DateInitiated = firstEvent.FoxEvent?.EventTime.ToUniversalTime(),
                        DateCompleted = null,
                    };
                // New and any other event type give Unknown with no dates, even though events
                // exist.
                case FoxCentral.Domain.WorkEventType.New:
                default:
                    return new InstanceActivityWorkItemData
                    {
                        Status = "Unknown",
                        Message = null,
                        DateInitiated = null,
                        DateCompleted = null,
                    };
            };
        }

        /// <summary>
        /// Implemented from the IInstanceActivityHelper.
        /// 
        /// Validates the properties on the InstanceActivityPageDto.
        /// 
        /// A model must be provided and must have a positive non-zero InstanceId. The page and pageSize are not
        /// validated here.
        /// 
        /// The sort params must both be provided and valid.
        /// </summary>
        public bool ValidateInstanceActivityPageInfo(InstanceActivityPageDto pageDto)
        {
            // A null model or an InstanceId of zero or below fails before the sort check. The sort
            // check matches exact strings, so "ASC" or "Bot" fail.
            if (pageDto == null || pageDto.InstanceId <= 0)
            {
                return false;
            }

            return this.ValidateSortParams(pageDto.SortDirection, pageDto.SortField);
        }

        /// <summary>
        /// Implemented from the IInstanceActivityHelper.
        /// 
        /// This returns the list of InstanceActivityDtos sorted by the given sortField in the given sortDirection.
        /// 
        /// Throws an ArgumentNullException for the given instanceActivityDtos if it's null.
        /// Throws an ArgumentException if the given sortDirection or sortField is invalid.
        /// </summary>
        public IList<InstanceActivityDto> GetSortedInstanceActivityDtoList(IList<InstanceActivityDto> instanceActivityDtos, string sortDirection, string sortField)
        {
            instanceActivityDtos = instanceActivityDtos ?? throw new ArgumentNullException(nameof(instanceActivityDtos));

            // Validation runs first, so the default branches of both switches run only if
            // ValidateSortParams accepts a field that the switch does not list. Keep the field
            // names in both places in step when adding one.
            if (!this.ValidateSortParams(sortDirection, sortField))
            {
                throw new ArgumentException("Sort direction or field is invalid.");
            }

            // Any direction that passes validation and is not "asc" must be "desc", so the else
            // branch handles descending order.
            if (sortDirection == "asc")
            {
                switch (sortField)
                {
                    case "recordNumber":
                        {
                            // OrderBy is stable and ToList builds a new list, so ties keep their
                            // input order and the caller's list is left unchanged. Null strings
                            // and dates sort first when ascending and last when descending.
                            instanceActivityDtos = instanceActivityDtos.OrderBy(wi => wi.RecordNumber).ToList();
                            break;
                        }
                    case "bot":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderBy(wi => wi.BotName).ToList();
                            break;
                        }
                    case "message":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderBy(wi => wi.Message).ToList();
                            break;
                        }
                    case "status":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderBy(wi => wi.Status).ToList();
                            break;
                        }
                    case "dateInitiated":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderBy(wi => wi.DateInitiated).ToList();
                            break;
                        }
                    case "dateCompleted":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderBy(wi => wi.DateCompleted).ToList();
                            break;
                        }
                    default:
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderBy(wi => wi.RecordNumber).ToList();
                            break;
                        }
                }
            }
            else
            {
                switch (sortField)
                {
                    case "recordNumber":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderByDescending(wi => wi.RecordNumber).ToList();
                            break;
                        }
                    case "bot":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderByDescending(wi => wi.BotName).ToList();
                            break;
                        }
                    case "message":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderByDescending(wi => wi.Message).ToList();
                            break;
                        }
                    case "status":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderByDescending(wi => wi.Status).ToList();
                            break;
                        }
                    case "dateInitiated":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderByDescending(wi => wi.DateInitiated).ToList();
                            break;
                        }
                    case "dateCompleted":
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderByDescending(wi => wi.DateCompleted).ToList();
                            break;
                        }
                    default:
                        {
                            instanceActivityDtos = instanceActivityDtos.OrderByDescending(wi => wi.RecordNumber).ToList();
                            break;
                        }
                }
            }

            return instanceActivityDtos;
        }

        /// <summary>
        /// Implemented from the IInstanceActivityHelper.
        /// 
        /// This method Skips and Takes the InstanceActivityDtos from the given list. The number Skipped is
        /// 1 less than the page number times the given pageSize. The number Taken is the pageSize.
        /// 
        /// If the passed in getOnlyCurrentPage value is false this will take all elements up to and including the
        /// requested page.
        /// 
        /// An empty list is returned as it is.
        /// 
        /// Throws an ArgumentNullException for the given instanceActivityDtos if it's null.
        /// Throws an ArgumentException if the given page or pageSize is invalid.
        /// </summary>
        public IList<InstanceActivityDto> GetPagesOfInstanceActivityDtos(IList<InstanceActivityDto> instanceActivityDtos, int page, int pageSize, bool getOnlyCurrentPage)
        {
            instanceActivityDtos = instanceActivityDtos ?? throw new ArgumentNullException(nameof(instanceActivityDtos));

            // An empty list is returned as the same instance before any page checks, so any page
            // or pageSize, even zero or negative, is accepted for empty input.
            if (!instanceActivityDtos.Any())
            {
                return instanceActivityDtos;
            }

            // pageSize is checked here because it is the divisor in the page count below.
            if (pageSize <= 0)
            {
                throw new ArgumentException("Page size is invalid.");
            }

            // Ceiling counts a partial last page: 23 items with pageSize 10 gives 2.3, rounded up
            // to 3 pages. With a non-empty list and a positive size, the count is at least 1.
            var pageCount = (int)Math.Ceiling((double)instanceActivityDtos.Count / pageSize);
            if (!this.ValidatePageParams(page, pageSize, pageCount, getOnlyCurrentPage))
            {
                throw new ArgumentException("Page or page size is invalid.");
            }

            if (getOnlyCurrentPage)
            {
                // For example, page 3 with size 10 over 23 items skips 20 and takes the last 3.
                return instanceActivityDtos.Skip((page - 1) * pageSize).Take(pageSize).ToList();
            }
            else
            {
                // Cumulative mode takes everything up to the end of the requested page: page 2
                // with size 10 returns the first 20. page may exceed pageCount here, so page 5
                // returns all 23 items.
                return instanceActivityDtos.Take(page * pageSize).ToList();
            }
        }

        /// <summary>
        /// A private validation method to check that the given sort params are valid.
        /// </summary>
        private bool ValidateSortParams(string sortDirection, string sortField)
        {
            // Only the lowercase strings "asc" and "desc" pass. Null, whitespace or any other
            // casing returns false.
            if (string.IsNullOrWhiteSpace(sortDirection) || (sortDirection != "asc" && sortDirection != "desc"))
            {
                return false;
            }

            // These six names are the only accepted fields, and they match the case labels in
            // GetSortedInstanceActivityDtoList.
            if (string.IsNullOrWhiteSpace(sortField)
                || (sortField != "recordNumber"
                    && sortField != "message" && sortField != "bot" && sortField != "status" && sortField != "dateInitiated" && sortField != "dateCompleted"))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// A private validation method to check that the given page params are valid.
        /// </summary>
        private bool ValidatePageParams(int page, int pageSize, int pageCount, bool getOnlyCurrentPage)
        {
            // All three values must be positive for any request.
            if ((page <= 0) || (pageSize <= 0) || (pageCount <= 0))
            {
                return false;
            }

            // The upper bound applies only to single-page requests. A cumulative request may ask
            // beyond the last page and receives the whole list.
            if (getOnlyCurrentPage && (page > pageCount))
            {
                return false;
            }

            return true;
        }
    }
}
