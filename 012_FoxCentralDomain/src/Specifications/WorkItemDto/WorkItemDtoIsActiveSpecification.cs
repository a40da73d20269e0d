using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications.WorkEventDto;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.WorkItemDto
{
    /// <summary>
    /// DTO form of the active rule: no events, or the newest event by EventTime is Started or
    /// Continued.
    /// </summary>
    public class WorkItemDtoIsActiveSpecification : Specification<Domain.Dtos.WorkItemDto>
    {
        /// <summary>
        /// Specification to query for active Work Items. An active Work Item is one without any Work Event or the latest Work Event with status Started or Continued.
        /// </summary>
        /// <returns>Expression</returns>
        public override Expression<Func<Domain.Dtos.WorkItemDto, bool>> ToExpression()
        {
            // Any is tested first so First never runs on an empty collection.
            return workItem => !workItem.WorkEvents.Any() || activeWorkEventSpec.IsSatisfiedBy(
                       workItem.WorkEvents.OrderByDescending(workEvent => 
                           workEvent.FoxEvent.EventTime).First());
        }
        private readonly WorkEventDtoHasActiveStatusSpecification activeWorkEventSpec = new WorkEventDtoHasActiveStatusSpecification();
    }
}
