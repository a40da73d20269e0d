/*
 * Applies the same Started-or-Continued test to WorkEventDto; WorkItemDtoIsActiveSpecification
 * uses it on a DTO work item's latest event.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.WorkEventDto
{
    public class WorkEventDtoHasActiveStatusSpecification : Specification<Domain.Dtos.WorkEventDto>
    {
        public override Expression<Func<Domain.Dtos.WorkEventDto, bool>> ToExpression()
        {
            return workEvent => workEvent.Status == FoxCentral.Domain.WorkEventType.Started || workEvent.Status == FoxCentral.Domain.WorkEventType.Continued;
        }
    }
}
