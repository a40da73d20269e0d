/*
 * Matches the single bot with a given positive id.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Bots
{
    public class BotHasIdSpecification : Specification<Bot>
    {
        private readonly int id;

        public BotHasIdSpecification(int id)
        {
            // Zero and negative ids throw ArgumentOutOfRangeException when the specification is
            // built, so an invalid id fails early instead of silently matching nothing.
            if (id <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(id));
            }
            
            this.id = id;
        }

        public override Expression<Func<Bot, bool>> ToExpression()
        {
            return bot => bot.Id.Equals(this.id);
        }
    }
}
