/*
 * Serves job instances to web callers as single summaries or details, per-user lists, sorted
 * pages, and CSV downloads of an instance's input or output rows. Instances fall into two kinds by
 * a dataset flag. Non-dataset instances are loaded with their work items, work events and events
 * and mapped whole. Dataset instances are projected to the instance plus a work item count and a
 * started flag, with no work items included. The list and page methods share GetInstanceDtos,
 * which limits instances to the job botflows the botflow service returns for the user.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications;
using FoxCentral.Domain.Specifications.JobInstance;
using FoxCentral.Domain.Specifications.ResultData;
using FoxCentral.Domain.Specifications.WorkItem;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Integration.Models;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Projections;
using Microsoft.EntityFrameworkCore;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace FoxCentral.Web.Services
{
    public class InstanceService : IInstanceService
    {
        private readonly FoxCentralContext dbContext;
        private readonly IJobInstanceToInstanceDtoMapper jobInstanceToInstanceDtoMapper;
        private readonly IJobInstanceToInstanceDetailDtoMapper jobInstanceToInstanceDetailDtoMapper;
        private readonly IInstanceHelper instanceHelper;
        private readonly IJobBotflowService jobBotflowService;

        public InstanceService(
            FoxCentralContext dbContext,
            IJobInstanceToInstanceDtoMapper jobInstanceToInstanceDtoMapper,
            IJobInstanceToInstanceDetailDtoMapper jobInstanceToInstanceDetailDtoMapper,
            IInstanceHelper instanceHelper,
            IJobBotflowService jobBotflowService)
        {
            // Each dependency is checked here, so a missing registration fails when the service is
            // built rather than on the first request.
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.jobInstanceToInstanceDtoMapper = jobInstanceToInstanceDtoMapper ?? throw new ArgumentNullException(nameof(jobInstanceToInstanceDtoMapper));
            this.jobInstanceToInstanceDetailDtoMapper = jobInstanceToInstanceDetailDtoMapper ?? throw new ArgumentNullException(nameof(jobInstanceToInstanceDetailDtoMapper));
            this.instanceHelper = instanceHelper ?? throw new ArgumentNullException(nameof(instanceHelper));
            this.jobBotflowService = jobBotflowService ?? throw new ArgumentNullException(nameof(jobBotflowService));
        }

        /// <summary>
        /// The hasDataset flag must match the instance's kind, because each query filters on it.
        /// For example, if instance 7 is a dataset instance and hasDataset is false, the
        /// non-dataset query finds nothing and NotFoundException is thrown.
        /// </summary>
        public async Task<InstanceDto> GetInstance(int instanceId, bool hasDataset)
        {
            if (hasDataset)
            {
                var instanceWithData = await GetDatasetJobInstance(instanceId);
                // A projected row can come back with a null Instance, so both the row and its
                // Instance are checked before mapping.
                if (instanceWithData == null || instanceWithData.Instance == null)
                {
                    throw new NotFoundException("Instance does not exist");
                }
                return jobInstanceToInstanceDtoMapper.MapDatasetInstance(instanceWithData.Instance, instanceWithData.WorkItemCount, instanceWithData.HasBeenStarted);
            }

            var instance = await GetJobInstance(instanceId);
            if (instance == null)
            {
                throw new NotFoundException("Instance does not exist");
            }
            return jobInstanceToInstanceDtoMapper.Map(instance);
        }

        /// <summary>
        /// Follows the same branching and not-found rules as GetInstance but maps through the
        /// detail mapper.
        /// </summary>
        public async Task<InstanceDetailDto> GetInstanceDetail(int instanceId, bool hasDataset)
        {
            if (hasDataset)
            {
                var instanceWithData = await GetDatasetJobInstance(instanceId);
                if (instanceWithData == null || instanceWithData.Instance == null)
                {
                    throw new NotFoundException("Instance does not exist");
                }
                return jobInstanceToInstanceDetailDtoMapper.MapDatasetInstance(instanceWithData.Instance, instanceWithData.WorkItemCount, instanceWithData.HasBeenStarted);
            }

            var instance = await GetJobInstance(instanceId);
            if (instance == null)
            {
                throw new NotFoundException("Instance does not exist");
            }
            return jobInstanceToInstanceDetailDtoMapper.Map(instance);
        }

        /// <summary>
        /// Loads the full graph the non-dataset mapper reads: the job, instance events with their
        /// FoxEvent, bots, and work items with work events and their FoxEvent. The filters keep
        /// only the given id, and only if the instance has no dataset.
        /// </summary>
        private async Task<JobInstance?> GetJobInstance(int instanceId)
        {
            return await dbContext.JobInstances
                .Include(ji => ji.Job)
                .Include(ji => ji.JobInstanceEvents)
                    .ThenInclude(ev => ev.FoxEvent)
                .Include(ji => ji.JobInstanceBots)
                .Include(ji => ji.WorkItems)
                    .ThenInclude(wi => wi.WorkEvents)
                        .ThenInclude(we => we.FoxEvent)
                .Where(new JobInstanceHasIdSpecification(instanceId))
                .Where(new JobInstanceHasDatasetSpecification(false))
                .FirstOrDefaultAsync();
        }

        /// <summary>
        /// Includes no work items. The projection supplies the work item count and started flag in
        /// their place, and only instances with a dataset match.
        /// </summary>
        private async Task<JobInstanceWithWorkItemCountAndHasBeenStarted?> GetDatasetJobInstance(int instanceId)
        {
            return await dbContext.JobInstances
                 .Include(ji => ji.Job)
                     .Include(ji => ji.JobInstanceEvents)
                         .ThenInclude(ev => ev.FoxEvent)
                 .Include(ji => ji.JobInstanceBots)
                 .Where(new JobInstanceHasIdSpecification(instanceId))
                 .Where(new JobInstanceHasDatasetSpecification(true))
                 .Select(JobInstanceProjection.JobInstanceWithWorkItemCountAndHasBeenStartedProjection)
                 .FirstOrDefaultAsync();
        }

        /// <summary>
        /// A null, empty or whitespace-only username is rejected before any query runs.
        /// </summary>
        public async Task<IList<InstanceDto>> GetInstances(string username)
        {
            if (string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentException(nameof(username));
            }

            var instanceDtos = await GetInstanceDtos(username);
            return instanceDtos;
        }

        /// <summary>
        /// Calls GetInstance with hasDataset set to true, so only dataset instances can be
        /// downloaded. A non-dataset id ends in NotFoundException thrown from GetInstance.
        /// </summary>
        public async Task<(string Content, string FileName)> GetInstanceData(int instanceId, bool isInput)
        {
            var instanceToDownload = await GetInstance(instanceId, true);

            if (instanceToDownload == null)
            {
                throw new NotFoundException("Instance not found");
            }

            // Input can always be requested. Output is refused unless the mapped instance reports
            // HasOutput.
            if (!isInput && !instanceToDownload.HasOutput)
            {
                throw new InvalidOperationException("Download not available");
            }

            List<CRecord[]> CRecordsList;
            // Input rows come from WorkItems and output rows from ResultData. Both are ordered by
            // DataFileRowId, so the CSV rows follow the original data file order.
            if (isInput)
            {
                CRecordsList = dbContext.WorkItems
                                     .Where(new WorkItemHasInstanceIdSpecification(instanceId))
                                     .OrderBy(wi => wi.DataFileRowId)
                                     .Select(wi => wi.GetCRecords())
                                     .ToList();
            } 
            else
            {
                CRecordsList = dbContext.ResultData
                                        .Where(new ResultDataHasJobInstanceIdSpecification(instanceId))
                                        .OrderBy(wi => wi.DataFileRowId)
                                        .Select(wi => wi.GetCRecords())
                                        .ToList();
            }

            // The second argument is true for output and false for input, letting the helper
            // format the two directions differently.
            var csv = instanceHelper.GetCsvForCRecords(CRecordsList, !isInput);

            // An empty or whitespace CSV is reported as a missing dataset rather than returned as
            // an empty file.
            if (string.IsNullOrWhiteSpace(csv))
            {
                throw new InvalidOperationException("Instance has no dataset");
            }

            string inputOrOutput = isInput ? "input" : "output";
            // The file name joins the instance name, its initiation time written as
            // year-month-day-hour-minute-second with hyphens, and "input" or "output". For
            // example, an instance named Batch gives "Batch_<time>_output.csv".
            return (csv, $"{instanceToDownload.Name}_{instanceToDownload.DateInitiated:yyyy-MM-dd-HH-mm-ss}_{inputOrOutput}.csv");

        }

        /// <summary>
        /// Checks run in this order: username, then a null page object, then the helper's page
        /// validation. Only after all three pass is the database queried.
        /// </summary>
        public async Task<InstancePageResultDto> GetPagesOfInstances(string username, InstancePageDto instancePageDto)
        {
            if (string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentException(nameof(username));
            }

            ArgumentNullException.ThrowIfNull(instancePageDto);

            if (!instanceHelper.ValidatePageInfo(instancePageDto))
            {
                throw new ArgumentException("Invalid page info.");
            }

            // Every instance the user can see is loaded and sorted in memory before paging.
            // TotalCount is therefore the full count, not the size of the returned page.
            var allInstances = await GetInstanceDtos(username);
            var sortedInstances = instanceHelper.GetSortedInstanceDtoList(allInstances, instancePageDto.SortDirection, instancePageDto.SortField);

            var instancePageResult = new InstancePageResultDto
            {
                TotalCount = allInstances.Count,
                Page = instancePageDto.Page,
                PageSize = instancePageDto.PageSize,
                SortField = instancePageDto.SortField,
                SortDirection = instancePageDto.SortDirection,
                Instances = instanceHelper.GetPagesOfInstanceDtos(sortedInstances,
                    instancePageDto.Page,
                    instancePageDto.PageSize,
                    instancePageDto.GetOnlyCurrentPage)
            };

            return instancePageResult;
        }

        /// <summary>
        /// Builds the unsorted list of every instance under the user's botflows. Non-dataset
        /// instances come first and dataset instances follow.
        /// </summary>
        private async Task<IList<InstanceDto>> GetInstanceDtos(string username)
        {
            // The botflow ids are used as job ids in the filters below. If the user has no
            // botflows, both queries match nothing and an empty list is returned.
            var userBotflows = await jobBotflowService.GetJobBotflows(username);
            var jobBotflowIds = userBotflows.Select(jobBotflowDto => jobBotflowDto.JobBotflowId);

            var instanceDtos = new List<InstanceDto>();

            // Non-dataset instances need the full work item and event graph because the plain
            // mapper reads it.
            var jobInstances = await dbContext.JobInstances
                .Where(new JobInstanceHasDatasetSpecification(false))
                .Include(ji => ji.Job)
                .Include(ji => ji.JobInstanceEvents)
                    .ThenInclude(ev => ev.FoxEvent)
                .Include(ji => ji.WorkItems)
                    .ThenInclude(wi => wi.WorkEvents)
                        .ThenInclude(we => we.FoxEvent)
                .Where(new JobInstanceHasJobIdsSpecification(jobBotflowIds))
                .ToListAsync();

            foreach (JobInstance jobInstance in jobInstances)
            {
                instanceDtos.Add(jobInstanceToInstanceDtoMapper.Map(jobInstance));
            }

            // Dataset instances go through the same projection as GetDatasetJobInstance, so list
            // entries carry the same count and started flag as single lookups.
            var jobInstancesWithDatasets = await dbContext.JobInstances
                .Where(new JobInstanceHasDatasetSpecification(true))
                .Include(ji => ji.Job)
                .Include(ji => ji.JobInstanceEvents)
                    .ThenInclude(ev => ev.FoxEvent)
                .Where(new JobInstanceHasJobIdsSpecification(jobBotflowIds))
                .Select(JobInstanceProjection.JobInstanceWithWorkItemCountAndHasBeenStartedProjection)
                .ToListAsync();

            foreach (var instance in jobInstancesWithDatasets)
            {
                instanceDtos.Add(jobInstanceToInstanceDtoMapper.MapDatasetInstance(instance.Instance, instance.WorkItemCount, instance.HasBeenStarted));
            }

            // No sorting is applied here. GetInstances returns this order as is, and only
            // GetPagesOfInstances sorts.
            return instanceDtos;
        }
    }
}
