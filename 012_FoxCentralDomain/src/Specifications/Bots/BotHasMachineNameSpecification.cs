/*
 * Matches bots whose machine name appears in a given set of names.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Bots
{
    public class BotHasMachineNameSpecification : Specification<Bot>
    {
        private readonly IEnumerable<string> validMachineNames;

        public BotHasMachineNameSpecification(IEnumerable<string> validMachineNames)
        {
            this.validMachineNames = validMachineNames;
        }

        public override Expression<Func<Bot, bool>> ToExpression()
        {
            // The set is held by reference and tested with Enumerable.Contains. An empty set
            // matches no bot, and a bot whose machine name is null matches only if the set
            // contains null.
            return bot => this.validMachineNames.Contains(bot.MachineName);
        }
    }
}
