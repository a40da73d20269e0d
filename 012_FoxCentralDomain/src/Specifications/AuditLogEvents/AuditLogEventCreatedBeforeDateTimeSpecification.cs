/*
 * Matches audit log events timestamped before a given cutoff, returned as an expression tree so it
 * can be applied to a query.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.AuditLogEvents
{
    public class AuditLogEventCreatedBeforeDateTimeSpecification : Specification<AuditLogEvent>
    {
        private readonly DateTimeOffset beforeDateTime;

        public AuditLogEventCreatedBeforeDateTimeSpecification(DateTimeOffset beforeDateTime)
        {
            this.beforeDateTime = beforeDateTime;
        }

        public override Expression<Func<AuditLogEvent, bool>> ToExpression()
        {
            // The comparison is strict less-than, so an event stamped at exactly the cutoff does
            // not match.
            return auditLogEvent => auditLogEvent.Timestamp < this.beforeDateTime;
        }
    }
}
