/*
 * Matches jobs that have at least one bot machine, and treats a null BotMachines collection as
 * empty, so such a job gives false.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasBotMachineAssignedSpecification : Specification<FoxCentral.Domain.Job>
    {
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                job.BotMachines != null && job.BotMachines.Count > 0;
    }
}
