/*
 * Matches bots whose user name equals a given non-blank user name.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Bots
{
    public class BotHasUsernameSpecification : Specification<Bot>
    {
        private readonly string username;

        public BotHasUsernameSpecification(string username)
        {
            // Null, empty and whitespace-only user names all throw ArgumentOutOfRangeException.
            if (string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentOutOfRangeException(nameof(username));
            }
            
            this.username = username;
        }

        public override Expression<Func<Bot, bool>> ToExpression()
        {
            // Bots with a null user name are excluded before Equals runs, so evaluation in memory
            // never dereferences null; the comparison is case-sensitive.
            return bot => bot.UserName != null && bot.UserName.Equals(this.username);
        }
    }
}
