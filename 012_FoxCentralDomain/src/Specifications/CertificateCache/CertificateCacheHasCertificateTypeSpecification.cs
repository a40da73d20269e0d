/*
 * Matches certificate cache entries of a given certificate type.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.CertificateCache
{
    /// <summary>
    /// The entity is written as Domain.CertificateCache because this namespace is itself named
    /// CertificateCache, and inside it the bare name would resolve to the namespace rather than to
    /// the type.
    /// </summary>
    public class CertificateCacheHasCertificateTypeSpecification : Specification<Domain.CertificateCache>
    {
        private readonly CertificateType certificateType;

        public CertificateCacheHasCertificateTypeSpecification(CertificateType certificateType)
        {
            this.certificateType = certificateType;
        }

        public override Expression<Func<Domain.CertificateCache, bool>> ToExpression()
        {
            return certificateCache => certificateCache.CertificateType == this.certificateType;
        }
    }
}
