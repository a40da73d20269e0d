/*
 * Compares certificates by thumbprint, ignoring case.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace FoxCentral.Infrastructure.Comparers.Certificates
{
    public class X509Certificate2EqualityComparer : IEqualityComparer<X509Certificate2>
    {
        public bool Equals(X509Certificate2? x, X509Certificate2? y)
        {
            // A null certificate or one without a thumbprint equals nothing, not even itself, so
            // two nulls compare unequal.
            if (string.IsNullOrEmpty(y?.Thumbprint)) return false;

            return !string.IsNullOrEmpty(x?.Thumbprint) && x.Thumbprint.Equals(y.Thumbprint, StringComparison.CurrentCultureIgnoreCase);
        }

        public int GetHashCode(X509Certificate2 obj) => obj.GetHashCode();
    }
}
