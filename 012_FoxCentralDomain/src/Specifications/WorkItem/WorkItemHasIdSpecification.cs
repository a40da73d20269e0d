using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.WorkItem
{
    /// <summary>
    /// Matches the single work item with a given id.
    /// </summary>
    public class WorkItemHasIdSpecification : Specification<Domain.WorkItem>
    {
        private readonly int id;

        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="id"> Id of Work Item</param>
        public WorkItemHasIdSpecification(int id)
        {
            // Zero and negative ids are rejected when the rule is built, so an invalid id never
            // reaches a query.
            if (id <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(id));
            }

            this.id = id;
        }

        /// <summary>
        /// Specification to query for the Work Item with the given id.
        /// </summary>
        /// <returns>Expression</returns>
        public override Expression<Func<Domain.WorkItem, bool>> ToExpression()
        {
            return workItem => workItem.Id == this.id;
        }
    }
}
