/*
 * Exposes an X509Certificate2Collection as a lazily yielded IEnumerable<X509Certificate2>, so that
 * LINQ can work on typed certificates.
 */
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace FoxCentral.Infrastructure.Extensions
{
    public static class X509Certificate2CollectionExtensions
    {
        public static IEnumerable<X509Certificate2>
        AsIEnumerable(this X509Certificate2Collection certificates)
        {
            // Because this is an iterator block, the enumerator is created only when the caller
            // starts iterating, and a fresh one is created for each new enumeration.
            X509Certificate2Enumerator enumerator 
                = certificates.GetEnumerator();
            while (enumerator.MoveNext()) 
            {
                yield return enumerator.Current;
            }
        }
    }
}
