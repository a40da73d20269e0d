/*
 * Matches bots whose name equals a given non-blank name exactly.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Bots
{
    public class BotHasNameSpecification : Specification<Bot>
    {
        private readonly string name;

        public BotHasNameSpecification(string name)
        {
            // Null, empty and whitespace-only names throw ArgumentOutOfRangeException.
            if (string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
            {
                throw new ArgumentOutOfRangeException(nameof(name));
            }
            
            this.name = name;
        }

        public override Expression<Func<Bot, bool>> ToExpression()
        {
            // The null guard stops bots without a name from matching, and from throwing when the
            // expression runs in memory.
            return bot => bot.Name != null && bot.Name.Equals(this.name);
        }
    }
}
