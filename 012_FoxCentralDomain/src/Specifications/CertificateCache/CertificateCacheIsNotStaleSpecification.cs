/*
 * Matches cache entries that were synced within the last timeout seconds.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.CertificateCache
{
    public class CertificateCacheIsNotStaleSpecification : Specification<Domain.CertificateCache>
    {
        private readonly int timeoutInSeconds;

        public CertificateCacheIsNotStaleSpecification(int timeoutInSeconds)
        {
            // A zero or negative timeout throws, since it would make every entry count as stale.
            if (timeoutInSeconds <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(timeoutInSeconds));
            }
                
            this.timeoutInSeconds = timeoutInSeconds;
        }

        public override Expression<Func<Domain.CertificateCache, bool>> ToExpression()
        {
            // An entry stays fresh while now is strictly before LastSync plus the timeout. For
            // example, a sync at 10:00:00 with 300 seconds matches until 10:05:00. Now is read
            // from DateTime.UtcNow each time the expression is evaluated.
            return certificateCache => DateTime.UtcNow < certificateCache.LastSync.AddSeconds(this.timeoutInSeconds);
        }
    }
}
