/*
 * Treats a parent job-instance DTO as active when it has no events or its latest event has status
 * Continued.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Domain.Dtos;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.JobInstanceDto
{
    public class JobInstanceDtoIsActiveSpecification : Specification<FoxCentral.Domain.Dtos.JobInstanceParentDto>
    {
        /// <summary>
        /// The status test is handed to a new JobInstanceDtoHasStatusSpecification through
        /// IsSatisfiedBy, and that object is created inside the expression on each evaluation.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Dtos.JobInstanceParentDto, bool>> ToExpression() =>
            (jobInstance) =>
                !jobInstance.JobInstanceEvents.Any()
                || new JobInstanceDtoHasStatusSpecification(JobInstanceEventType.Continued).IsSatisfiedBy(jobInstance);
    }
}
