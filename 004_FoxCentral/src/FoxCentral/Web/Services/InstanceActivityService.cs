/*
 * Builds a paged list of per-work-item activity records for one job instance.
 * GetInstanceActivities validates the request and then takes one of two paths. When the sort field
 * is "recordNumber", the database counts, orders and pages the work items by DataFileRowId. For
 * any other field, every work item of the instance is loaded and the activity helper sorts and
 * pages the finished DTOs. Both paths end in GetInstanceActivityDtos, which works out a single
 * instance status, looks up each work item's bot in a map of all bots, and maps each non-null work
 * item to a DTO.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.JobInstance;
using FoxCentral.Domain.Specifications.WorkItem;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.Services
{
    public class InstanceActivityService : IInstanceActivityService
    {
        private readonly FoxCentralContext dbContext;
        private readonly IWorkItemToInstanceActivityDtoMapper workItemToInstanceActivityDtoMapper;
        private readonly IInstanceHelper instanceHelper;
        private readonly IInstanceActivityHelper instanceActivityHelper;
        private readonly IBotHelper botHelper;

        /// <summary>
        /// Constructor for InstanceActivityService
        /// </summary>
        public InstanceActivityService(
            FoxCentralContext dbContext,
            IWorkItemToInstanceActivityDtoMapper workItemToInstanceActivityDtoMapper,
            IInstanceHelper instanceHelper,
            IInstanceActivityHelper instanceActivityHelper,
            IBotHelper botHelper)
        {
            // Each dependency is checked here, so a missing registration fails when the service is
            // built rather than partway through a request.
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.workItemToInstanceActivityDtoMapper = workItemToInstanceActivityDtoMapper ?? throw new ArgumentNullException(nameof(workItemToInstanceActivityDtoMapper));
            this.instanceHelper = instanceHelper ?? throw new ArgumentNullException(nameof(instanceHelper));
            this.instanceActivityHelper = instanceActivityHelper ?? throw new ArgumentNullException(nameof(instanceActivityHelper));
            this.botHelper = botHelper ?? throw new ArgumentNullException(nameof(botHelper));
        }

        /// <inheritdoc />
        public async Task<InstanceActivityPageResultDto> GetInstanceActivities(InstanceActivityPageDto pageDto)
        {
            pageDto = pageDto ?? throw new ArgumentNullException(nameof(pageDto));

            // An invalid page request throws before any database query runs.
            if (!instanceActivityHelper.ValidateInstanceActivityPageInfo(pageDto))
            {
                throw new ArgumentException("Invalid page info.");
            }

            // Both branches use this same id specification for the instance lookup.
            var jobInstanceByIdSpec = new JobInstanceHasIdSpecification(pageDto.InstanceId);

            // The comparison is exact and case-sensitive. Only this value gets database-side
            // sorting and paging; every other value, including other casings, goes to the
            // in-memory branch.
            if (pageDto.SortField == "recordNumber")
            {
                // Work items are deliberately left out of this load, because only the requested
                // slice is fetched below and attached to the instance.
                var instance = await dbContext.JobInstances
                    .Include(ji => ji.Job)
                    .Include(ji => ji.JobInstanceEvents)
                        .ThenInclude(ev => ev.FoxEvent)
                    .FirstOrDefaultAsync(jobInstanceByIdSpec);

                if (instance == null)
                {
                    throw new NotFoundException("Instance does not exist");
                }

                var workItemHasInstanceIdSpec = new WorkItemHasInstanceIdSpecification(pageDto.InstanceId);
                // The total is counted over all of the instance's work items, so TotalCount stays
                // correct whichever slice is loaded.
                var totalWorkItemCount = await dbContext.WorkItems
                    .Where(workItemHasInstanceIdSpec.ToExpression())
                    .CountAsync();

                IList<WorkItem> workItems;

                // The current-page mode skips (Page - 1) * PageSize rows and takes PageSize rows.
                // For example, Page 3 with PageSize 20 skips 40 rows and returns rows 41 to 60.
                if (pageDto.GetOnlyCurrentPage)
                {
                    // Only the exact string "asc" sorts ascending; any other value, including
                    // null, sorts descending.
                    if (pageDto.SortDirection == "asc")
                    {
                        workItems = await dbContext.WorkItems
                            .Where(workItemHasInstanceIdSpec.ToExpression())
                            .Include(wi => wi.WorkEvents)
                                .ThenInclude(we => we.FoxEvent)
                            .OrderBy(wi => wi.DataFileRowId)
                            .Skip((pageDto.Page - 1) * pageDto.PageSize)
                            .Take(pageDto.PageSize)
                            .ToListAsync();
                    }
                    else
                    {
                        workItems = await dbContext.WorkItems
                            .Where(workItemHasInstanceIdSpec.ToExpression())
                            .Include(wi => wi.WorkEvents)
                                .ThenInclude(we => we.FoxEvent)
                            .OrderByDescending(wi => wi.DataFileRowId)
                            .Skip((pageDto.Page - 1) * pageDto.PageSize)
                            .Take(pageDto.PageSize)
                            .ToListAsync();
                    }
                }
                else
                {
                    // Without the current-page flag, everything from the first row through the end
                    // of the requested page is returned. For example, Page 3 with PageSize 20
                    // returns the first 60 rows.
                    if (pageDto.SortDirection == "asc")
                    {
                        workItems = await dbContext.WorkItems
                            .Where(workItemHasInstanceIdSpec.ToExpression())
                            .Include(wi => wi.WorkEvents)
                                .ThenInclude(we => we.FoxEvent)
                            .OrderBy(wi => wi.DataFileRowId)
                            .Take(pageDto.Page * pageDto.PageSize)
                            .ToListAsync();
                    }
                    else
                    {
                        workItems = await dbContext.WorkItems
                            .Where(workItemHasInstanceIdSpec.ToExpression())
                            .Include(wi => wi.WorkEvents)
                                .ThenInclude(we => we.FoxEvent)
                            .OrderByDescending(wi => wi.DataFileRowId)
                            .Take(pageDto.Page * pageDto.PageSize)
                            .ToListAsync();
                    }
                }
                // The instance's collection is replaced with just the loaded slice, so only these
                // items are turned into DTOs.
                instance.WorkItems = workItems;

                // Instance status is computed from the database count and an activity check over
                // all of the instance's work items, not just the loaded page.
                var instanceHasActivity = await dbContext.WorkItems
                    .Where(workItemHasInstanceIdSpec.ToExpression())
                    .AnyAsync(wi => wi.WorkEvents.Any());
                // This calls the three-argument overload, so the status uses the whole-instance
                // count and activity flag rather than values taken from the loaded slice.
                var activities = await GetInstanceActivityDtos(instance, totalWorkItemCount, instanceHasActivity);

                var result = new InstanceActivityPageResultDto
                {
                    InstanceId = pageDto.InstanceId,
                    TotalCount = totalWorkItemCount,
                    Page = pageDto.Page,
                    PageSize = pageDto.PageSize,
                    SortField = pageDto.SortField,
                    SortDirection = pageDto.SortDirection,
                    GetOnlyCurrentPage = pageDto.GetOnlyCurrentPage,
                    Activities = activities
                };

                return result;
            }
            else
            {
                // This branch loads every work item with its events and their FoxEvent. Memory use
                // and query size therefore grow with the size of the instance.
                var instance = await dbContext.JobInstances
                .Include(ji => ji.Job)
                .Include(ji => ji.JobInstanceEvents)
                    .ThenInclude(ev => ev.FoxEvent)
                .Include(ji => ji.WorkItems)
                    .ThenInclude(w => w.WorkEvents)
                        .ThenInclude(ev => ev.FoxEvent)
                .FirstOrDefaultAsync(jobInstanceByIdSpec);

                if (instance == null)
                {
                    throw new NotFoundException("Instance does not exist");
                }

                // The single-argument overload takes the count and the activity flag from the
                // fully loaded collection.
                var activities = await GetInstanceActivityDtos(instance);

                // Sorting has to happen before paging, so that the page slices come from the
                // ordered list.
                var sortedActivities = instanceActivityHelper.GetSortedInstanceActivityDtoList(activities, pageDto.SortDirection, pageDto.SortField);
                var paginatedActivities = instanceActivityHelper.GetPagesOfInstanceActivityDtos(sortedActivities, pageDto.Page, pageDto.PageSize, pageDto.GetOnlyCurrentPage);

                var result = new InstanceActivityPageResultDto
                {
                    InstanceId = pageDto.InstanceId,
                    TotalCount = instance.WorkItems.Count,
                    Page = pageDto.Page,
                    PageSize = pageDto.PageSize,
                    SortField = pageDto.SortField,
                    SortDirection = pageDto.SortDirection,
                    GetOnlyCurrentPage = pageDto.GetOnlyCurrentPage,
                    Activities = paginatedActivities
                };

                return result;
            }
        }

        /// <summary>
        /// Retrieves the instance activity records for an instance and formats them into a list of DTOs.
        /// </summary>
        /// <remarks>
        /// Each activity includes a status determined by the instance status and, where a known bot is assigned, that bot's name and status.
        /// </remarks>
        private Task<IList<InstanceActivityDto>> GetInstanceActivityDtos(JobInstance instance)
        {
            // The instance counts as active if at least one work item has at least one work event.
            // The check runs in memory, so WorkItems and their WorkEvents must already be loaded,
            // as the in-memory branch does.
            var instanceHasActivity = instance.WorkItems.Any(workItem => workItem.WorkEvents.Any());
            return GetInstanceActivityDtos(instance, instance.WorkItems.Count, instanceHasActivity);
        }

        /// <summary>
        /// The caller supplies the work item count and the activity flag, so the status can reflect
        /// the whole instance even when instance.WorkItems holds only one page.
        /// </summary>
        private async Task<IList<InstanceActivityDto>> GetInstanceActivityDtos(JobInstance instance, int workItemCount, bool instanceHasActivity)
        {
            // All bots, with their BotActivity, are loaded on every call and keyed by Id, so each
            // work item's bot is found by a dictionary lookup instead of a separate query.
            var botMap = await dbContext.Bots
                .Include(b => b.BotActivity)
                .ToDictionaryAsync(b => b.Id);

            // The status is computed once and shared by every DTO in the result.
            var instanceStatus = instanceHelper.GetStatusForDatasetInstance(instance, workItemCount, instanceHasActivity);

            // A null status or a blank Status string aborts the whole request instead of returning
            // DTOs with an empty status.
            if (instanceStatus == null || string.IsNullOrWhiteSpace(instanceStatus.Status))
            {
                throw new InvalidOperationException("Instance status cannot be determined.");
            }

            var dtos = new List<InstanceActivityDto>();

            // The DTOs follow the collection's order, which in the recordNumber path is already
            // the database order.
            foreach (var workItem in instance.WorkItems)
            {
                // Null entries are skipped, so the list can be shorter than the work item count
                // used for the status.
                if (workItem != null)
                {
                    var botName = string.Empty;
                    var botStatus = string.Empty;

                    // If the bot id is missing, or the id is not in the map, the name comes from
                    // GetBotName(null) and botStatus stays an empty string.
                    if (!workItem.BotId.HasValue || !botMap!.TryGetValue(workItem.BotId.Value, out var bot))
                    {
                        botName = botHelper.GetBotName(null);
                    }
                    else
                    {
                        botName = botHelper.GetBotName(bot);
                        botStatus = botHelper.GetBotStatus(bot);
                    }

                    // Each DTO gets the shared status string together with this work item's bot
                    // name and bot status.
                    dtos.Add(workItemToInstanceActivityDtoMapper.Map(workItem, instanceStatus.Status, botName, botStatus));
                }
            }

            return dtos;
        }
    }
}
