/*
 * Status and completion date for job instances, CSV output for CRecord arrays, and validation,
 * sorting and paging of InstanceDto lists. Dataset instances get their own status call, which
 * takes the work item count and whether the instance has started.
 */
using FoxCentral.Domain;
using FoxCentral.Integration.Models;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Helpers;

public interface IInstanceHelper
{
    Models.InstanceStatus GetInstanceStatus(JobInstance instance);
    DateTimeOffset? GetInstanceCompletedDate(JobInstance instance);
    string GetCsvForCRecords(List<CRecord[]> cRecords, bool includeAddedFields);
    Models.InstanceStatus GetStatusForDatasetInstance(JobInstance instance, int workItemCount, bool hasBeenStarted);
    bool ValidatePageInfo(InstancePageDto instancePageDto);
    IList<InstanceDto> GetSortedInstanceDtoList(IList<InstanceDto> instanceDtos, string sortDirection,
        string sortField);
    IList<InstanceDto> GetPagesOfInstanceDtos(IList<InstanceDto> instanceDtos, int page, int pageSize,
        bool getOnlyCurrentPage);
}
