/*
 * Builds a WorkItemDto whose child instance comes from the separately passed jobInstance, not from
 * the work item. WorkEvents is a deferred Select, so the events are mapped each time the DTO's
 * sequence is enumerated.
 */
using System.Linq.Expressions;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Mappers;

/// <summary>
/// Maps a WorkItem instance to a WorkItemDto instance.
/// </summary>
public class WorkItemMapper
{
    public static WorkItemDto MapWorkItemToDto(WorkItem workItem, JobInstance jobInstance)
    {
        return new WorkItemDto
        {
            WorkEvents = workItem.WorkEvents.Select(workEvent => WorkEventMapper.MapWorkEventToDto(workEvent)),
            JobInstance = Projections.JobInstanceProjection.MapInstanceToChildDto(jobInstance),
            JobInstanceId = workItem.JobInstanceId,
            Id = workItem.Id,
        };
    }
}
