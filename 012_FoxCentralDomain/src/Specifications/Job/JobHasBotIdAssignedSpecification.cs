/*
 * Matches jobs that list a bot with the given BotId among their Bots.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Job
{
    public class JobHasBotIdAssignedSpecification : Specification<FoxCentral.Domain.Job>
    {
        readonly int botId;

        public JobHasBotIdAssignedSpecification(int botId)
        {
            this.botId = botId;
        }

        /// <summary>
        /// A null Bots collection gives false rather than an exception, and botId is not
        /// range-checked, so any int is compared.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Job, bool>> ToExpression() =>
            (job) =>
                job.Bots != null && job.Bots.Select(b => b.BotId).Contains(botId);
    }
}
