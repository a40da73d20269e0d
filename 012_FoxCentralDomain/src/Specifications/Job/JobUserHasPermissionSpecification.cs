/*
 * Decides whether a given user may see a job, from the user's role and the job's list of per-user
 * links.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobUserHasPermissionSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly Domain.FoxCentralUser user;

        public JobUserHasPermissionSpecification(Domain.FoxCentralUser user)
        {
            // A null user throws ArgumentNullException here, so the predicate can read Role and Id
            // without further checks.
            user = user ?? throw new ArgumentNullException(nameof(user));

            this.user = user;
        }

        /// <summary>
        /// One clause is enough to grant access: administrators always, designers or participants
        /// when the job allows all of their role, and anyone listed in JobBotflowUsers, so a listed
        /// designer matches even when AllDesignersAllowed is false.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                    user.Role == UserRole.Administrator ||
                    (user.Role == UserRole.Designer && job.AllDesignersAllowed) ||
                    (user.Role == UserRole.Participant && job.AllParticipantsAllowed) ||
                    (job.JobBotflowUsers != null && job.JobBotflowUsers.Select(jbf => jbf.UserId).Contains(user.Id));
    }
}
