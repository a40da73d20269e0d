/*
 * Matches bots whose version string is neither null nor empty; a version made only of whitespace
 * still counts as set.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Bots
{
    public class BotHasVersionSetSpecification : Specification<Bot>
    {
        public override Expression<Func<Bot, bool>> ToExpression()
        {
            return bot => !string.IsNullOrEmpty(bot.Version);
        }
    }
}
