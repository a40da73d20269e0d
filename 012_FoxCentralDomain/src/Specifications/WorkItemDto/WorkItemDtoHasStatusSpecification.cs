using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Domain.Dtos;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.WorkItemDto
{
    /// <summary>
    /// Matches DTOs whose newest event, ordered by EventTime, has the target status.
    /// </summary>
    public class WorkItemDtoHasStatusSpecification : Specification<Domain.Dtos.WorkItemDto>
    {
        private readonly WorkEventType targetStatus;

        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="targetStatus"> Status of the latest Work Event</param>
        public WorkItemDtoHasStatusSpecification(WorkEventType targetStatus)
        {
            this.targetStatus = targetStatus;
        }

        /// <summary>
        /// Specification to query for Work Items whose latest Work Event has the given status.
        /// </summary>
        /// <returns>Expression</returns>
        public override Expression<Func<Domain.Dtos.WorkItemDto, bool>> ToExpression()
        {
            // Items with no events never match, unlike the active rule, which counts them as
            // active.
            return workItem => workItem.WorkEvents.Any() && workItem.WorkEvents.OrderByDescending(workEvent =>
                workEvent.FoxEvent.EventTime).First().Status == targetStatus;
        }
    }
}
