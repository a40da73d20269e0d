/*
 * Matches parent job-instance DTOs that hold at least one work item satisfying
 * WorkItemDtoIsActiveSpecification.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications.WorkItemDto;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstanceDto
{
    public class JobInstanceDtoHasActiveWorkItemsSpecification : Specification<FoxCentral.Domain.Dtos.JobInstanceParentDto>
    {
        /// <summary>
        /// One nested specification is created for each instance of this class, and its expression
        /// is requested on each ToExpression call.
        /// </summary>
        readonly WorkItemDtoIsActiveSpecification activeWorkItemSpec = new WorkItemDtoIsActiveSpecification();
        /// <summary>
        /// AsQueryable lets Any accept the nested expression; an empty WorkItems list gives false.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Dtos.JobInstanceParentDto, bool>> ToExpression() =>
            (jobInstance) =>
                jobInstance.WorkItems.AsQueryable().Any(activeWorkItemSpec.ToExpression());
    }
}
