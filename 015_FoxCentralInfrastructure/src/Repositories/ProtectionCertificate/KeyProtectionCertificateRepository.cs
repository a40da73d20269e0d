/*
 * Contracts for sources of protection certificates: a base interface returns the certificate set
 * asynchronously, and two derived interfaces split remote from local sources, where only the local
 * one can also add or remove X509 certificates.
 */
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Repositories.ProtectionCertificate;

public interface IKeyProtectionCertificateRepository
{
    Task<FoxCentral.Infrastructure.Models.ProtectionCertificates> GetCertificates();
}

/// <summary>
/// Remote source of key-protection certificates (the licensing server).
/// </summary>
public interface IRemoteKeyProtectionCertificateRepository : IKeyProtectionCertificateRepository
{
}

public interface ILocalKeyProtectionCertificateRepository : IKeyProtectionCertificateRepository
{
    void RemoveCertificates(IList<X509Certificate2> certificates);
    void AddCertificates(params X509Certificate2[] certsToAdd);
}
