/*
 * Maps between class types, optionally taking a network credential for key export.
 */
using System.Net;

namespace FoxCentral.Infrastructure.Mappers;

public interface IEncryptionCertificateMapper<in TSource, out TDestination>
    where TSource : class
    where TDestination : class
{
    TDestination Map(TSource source, NetworkCredential? exportKeyCredential = null);
}
