/*
 * Matches bot-job links by the bot id they hold, not by an id of the link itself.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.BotJobs
{
    public class BotJobHasIdSpecification : Specification<BotJob>
    {
        private readonly int id;

        public BotJobHasIdSpecification(int id)
        {
            this.id = id;
        }

        public override Expression<Func<BotJob, bool>> ToExpression()
        {
            // No range check is made on the id, unlike the bot id specification; any int is
            // accepted.
            return bot => bot.BotId.Equals(this.id);
        }
    }
}
