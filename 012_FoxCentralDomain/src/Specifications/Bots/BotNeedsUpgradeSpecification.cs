/*
 * Matches bots whose NeedsUpgrade flag equals the value given, so passing false selects the bots
 * that do not need an upgrade.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Bots
{
    public class BotNeedsUpgradeSpecification : Specification<Bot>
    {
        private readonly bool needsUpgrade;

        public BotNeedsUpgradeSpecification(bool needsUpgrade)
        {
            this.needsUpgrade = needsUpgrade;
        }

        public override Expression<Func<Bot, bool>> ToExpression()
        {
            return bot => bot.NeedsUpgrade == needsUpgrade;
        }
    }
}
