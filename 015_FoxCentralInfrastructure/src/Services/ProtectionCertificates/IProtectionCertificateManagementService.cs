/*
 * Contract for protection certificate handling: storing and reconciling decryption certificates
 * asynchronously, adding decryption certificates to a local store, fetching the certificate set,
 * and recording a current certificate whose thumbprint is exposed.
 */
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using FoxCentral.Infrastructure.Models;

namespace FoxCentral.Infrastructure.Services.ProtectionCertificates;

public interface IProtectionCertificateManagementService
{
    Task StoreAndReconcileDecryptionCertificates();
    void AddDecryptionCertsToLocalStore(IList<X509Certificate2> certsToAdd);
    Task<FoxCentral.Infrastructure.Models.ProtectionCertificates> GetProtectionCertificates();
    void RecordCurrentCertificate(X509Certificate2 certificate);
    string CurrentCertificateThumbprint { get; }
}
