/*
 * Builds the work item activity data for an instance, and validates, sorts and pages lists of
 * InstanceActivityDto; the paging call can return only the current page.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Helpers;

public interface IInstanceActivityHelper
{
    InstanceActivityWorkItemData GetWorkItemData(WorkItem workItemWithEvents, string instanceStatus);
    bool ValidateInstanceActivityPageInfo(InstanceActivityPageDto pageDto);
    IList<InstanceActivityDto> GetSortedInstanceActivityDtoList(IList<InstanceActivityDto> instanceActivityDtos,
        string sortDirection, string sortField);
    IList<InstanceActivityDto> GetPagesOfInstanceActivityDtos(IList<InstanceActivityDto> instanceActivityDtos,
        int page, int pageSize, bool getOnlyCurrentPage);
}
