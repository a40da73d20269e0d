/*
 * Keeps the local certificate store in step with the licensing service and merges both sources for
 * callers. Reconciliation reads the local store, then the remote one. It removes local
 * key-unprotect certificates that the remote no longer lists, adds remote ones missing locally,
 * and adds the key-protect certificate when no local certificate matches it. The thumbprint of the
 * certificate in current use sits in a static field, so every instance reads and writes the same
 * value.
 */
using FoxCentral.Infrastructure.Comparers.Certificates;
using FoxCentral.Infrastructure.Models;
using FoxCentral.Infrastructure.Repositories.ProtectionCertificate;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Services.ProtectionCertificates;

public class ProtectionCertificateManagementService : IProtectionCertificateManagementService
{
    private readonly IRemoteKeyProtectionCertificateRepository remoteStore;
    private readonly ILocalKeyProtectionCertificateRepository localStore;

    private static string currentCertificateThumbprint;

    static ProtectionCertificateManagementService()
    {
        ProtectionCertificateManagementService.currentCertificateThumbprint = string.Empty;
    }

    public ProtectionCertificateManagementService(
        IRemoteKeyProtectionCertificateRepository remoteStore,
        ILocalKeyProtectionCertificateRepository localStore)
    {
        this.remoteStore = remoteStore;
        this.localStore = localStore;
    }

    public string CurrentCertificateThumbprint => ProtectionCertificateManagementService.currentCertificateThumbprint;

    public async Task StoreAndReconcileDecryptionCertificates()
    {
        // Both reads finish before any change, so a remote failure, such as no installed license
        // or no certificates, leaves the local store as it was.
        var localCerts = await localStore.GetCertificates();
        var remoteCerts = await remoteStore.GetCertificates();

        //Find certificate that exists locally but are no longer found on the store, then remove.
        var certsToRemove = localCerts.KeyUnprotectCertificates
            .Except(remoteCerts.KeyUnprotectCertificates, new X509Certificate2EqualityComparer())
            .ToList();

        // Find both intersection by certificate thumbprint then add any remaining certificate onto the list
        var certsToAdd = remoteCerts.KeyUnprotectCertificates
            .Except(localCerts.KeyUnprotectCertificates)
            .ToArray();

        //Remove certificates generated with now decremented passphrase
        if (certsToRemove.Count > 0)
        {
            // Example: local {A, B} and remote {B, C} give A removed here and C added below.
            // Removal matches through the comparer, while the add list uses X509Certificate2's
            // default equality.
            localStore.RemoveCertificates(certsToRemove);
        }

        if (certsToAdd.Length > 0)
        {
            localStore.AddCertificates(certsToAdd);
        }

        //Download and store new protect key only if it does not exists in store.
        if (remoteCerts.KeyProtectCertificate is not null)
        {
            var certComparer = new X509Certificate2EqualityComparer();
            // The key-protect certificate is looked up among the local key-unprotect list, since
            // the local repository returns only that list.
            var certIsStored = localCerts.KeyUnprotectCertificates.Any(c => certComparer.Equals(c, remoteCerts.KeyProtectCertificate));
            if (!certIsStored)
                localStore.AddCertificates(remoteCerts.KeyProtectCertificate);
        }
    }

    /// <summary>
    /// A null or empty list returns early, so the store is never opened.
    /// </summary>
    public void AddDecryptionCertsToLocalStore(IList<X509Certificate2> certsToAdd)
    {
        if (certsToAdd == null || certsToAdd.Count < 1)
            return;

        localStore.AddCertificates(certsToAdd.ToArray());
    }

    public async Task<FoxCentral.Infrastructure.Models.ProtectionCertificates> GetProtectionCertificates()
    {
        // The remote store is read first; if it throws, the local store is not read.
        var remoteCertificates = await remoteStore.GetCertificates();
        var localCertificates = await localStore.GetCertificates();

        //merge unprotect sets of certificate
        var unprotectCertificatesSet = remoteCertificates.KeyUnprotectCertificates
            .Union(localCertificates.KeyUnprotectCertificates)
            .Distinct(new X509Certificate2EqualityComparer())
            .ToList();

        // Union first drops duplicates by default equality, then Distinct collapses any left that
        // the comparer treats as equal. The key-protect certificate comes from the remote source
        // only.
        var protectionCertificates = new FoxCentral.Infrastructure.Models.ProtectionCertificates
        {
            KeyProtectCertificate = remoteCertificates.KeyProtectCertificate,
            KeyUnprotectCertificates = unprotectCertificatesSet
        };

        return protectionCertificates;
    }

    /// <summary>
    /// Overwrites the shared static thumbprint, so every instance sees the new value; a null
    /// certificate throws NullReferenceException.
    /// </summary>
    public void RecordCurrentCertificate(X509Certificate2 certificate)
    {
        ProtectionCertificateManagementService.currentCertificateThumbprint = certificate.Thumbprint;
    }
}
