/*
 * Matches bot machines whose machine name equals a given non-blank name exactly.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.BotMachines
{
    public class BotMachineHasMachineNameSpecification : Specification<BotMachine>
    {
        private readonly string machineName;

        public BotMachineHasMachineNameSpecification(string machineName)
        {
            // Null, empty and whitespace-only names throw ArgumentOutOfRangeException, not
            // ArgumentNullException, so callers that catch by type must expect that.
            if (string.IsNullOrEmpty(machineName) || string.IsNullOrWhiteSpace(machineName))
            {
                throw new ArgumentOutOfRangeException(nameof(machineName));
            }
            
            this.machineName = machineName;
        }

        public override Expression<Func<BotMachine, bool>> ToExpression()
        {
            // string.Equals compares ordinally and case-sensitively in memory; a query provider
            // that translates the expression may apply its own comparison rules.
            return botMachine =>  botMachine.MachineName.Equals(this.machineName);
        }
    }
}
